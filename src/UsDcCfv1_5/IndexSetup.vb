' A dialog that edits index settings kept in shared globals (gIndexVal, the band start and end
' arrays, gUseAverageArray) and saves them with WriteIni when OK is pressed. OnLoad copies the
' globals into the controls, and btnOK_Click copies them back, turning any failed conversion into
' zero. The band list follows the band-count spinner: a new count resizes both band arrays and
' adds or removes list entries. Selecting a band shows its start and end values, and editing those
' boxes writes straight into the arrays, so band edits are live before OK or Cancel. Escape and
' Enter on any control act as Cancel and OK.
Namespace UsDcCfv1_5
Public Class IndexSetup
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Remembers the selected tab across instances of the dialog; it is stored only on OK and
    ''' restored in OnLoad.
    ''' </summary>
    Private Shared ourPageIndex As Short

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub tbxBandStart_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tbxBandStart.TextChanged
        Dim aIndex As Short
        Dim aFloat As Single
        Try
            ' Val reads the leading number and gives 0 for text with none, so "abc" stores 0. A
            ' negative such as "-3" is replaced by 1.
            aFloat = Val(tbxBandStart.Text)
            If aFloat < 0 Then
                aFloat = 1
            End If
        Catch aExcept As Exception
            aFloat = 1
        End Try
        ' List position i maps to array slot i, so the value goes to the selected band; with no
        ' selection the typed value is discarded.
        If lbxBands.SelectedIndex > -1 Then
            aIndex = lbxBands.SelectedIndex
            gBandStartArray(aIndex) = aFloat
        End If
    End Sub

    Private Sub tbxBandEnd_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tbxBandEnd.TextChanged
        Dim aIndex As Short
        Dim aFloat As Single
        Try
            ' Same parsing rules as the start box: a negative becomes 1, and unparseable text
            ' becomes 0.
            aFloat = Val(tbxBandEnd.Text)
            If aFloat < 0 Then
                aFloat = 1
            End If
        Catch aExcept As Exception
            aFloat = 1
        End Try
        If lbxBands.SelectedIndex > -1 Then
            aIndex = lbxBands.SelectedIndex
            gBandEndArray(aIndex) = aFloat
        End If
    End Sub

    Private Sub lbxBands_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbxBands.SelectedIndexChanged
        Dim aIndex As Short
        aIndex = lbxBands.SelectedIndex
        If aIndex > -1 Then
            ' Assigning Text raises the TextChanged handlers above, which parse the shown text
            ' back into the same slot of the selected band.
            tbxBandStart.Text = CleanSingle(gBandStartArray(aIndex))
            tbxBandEnd.Text = CleanSingle(gBandEndArray(aIndex))
        End If
    End Sub

    Private Sub udNumBands_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles udNumBands.ValueChanged
        Dim aIndex As Short
        Dim aFromIndex As Short
        Dim aToIndex As Short
        Dim aTempInt As Integer
        'VALIDATE Input
        Try
            ' The spinner's Decimal value is narrowed to Integer here, and a failed conversion
            ' leaves the list and arrays untouched.
            aTempInt = udNumBands.Value
            If aTempInt < 0 Then
                aTempInt = 0
            End If
        Catch aExcept As Exception
            Exit Sub
        End Try
        If aTempInt > 100 Then
            ' Setting Value raises this handler again with the new value.
            udNumBands.Value = CleanInt(100)
        End If
        If aTempInt <> 0 Then
            If aTempInt <> lbxBands.Items.Count Then
                gIndexVal.NumBands = aTempInt
                ' ReDim to NumBands makes NumBands+1 slots, and the list uses slots 0 to
                ' NumBands-1. For example, a count of 3 gives four slots, and Band1 to Band3 sit
                ' at list positions 0 to 2.
                ReDim Preserve gBandStartArray(gIndexVal.NumBands)
                ReDim Preserve gBandEndArray(gIndexVal.NumBands)
            End If
            If lbxBands.Items.Count < gIndexVal.NumBands Then
                ' Must Add to the Band List Box
                aFromIndex = lbxBands.Items.Count + 1
                aToIndex = gIndexVal.NumBands
                For aIndex = aFromIndex To aToIndex
                    lbxBands.Items.Add("Band" & CleanInt(aIndex))
                Next
            Else
                ' Must Remove from the Band List Box
                aFromIndex = gIndexVal.NumBands
                aToIndex = lbxBands.Items.Count - 1
                For aIndex = aFromIndex To aToIndex
                    lbxBands.Items.RemoveAt(gIndexVal.NumBands)
                Next
            End If
        End If
        ' A count of zero empties the list and shrinks each array to a single slot.
        If udNumBands.Value = 0 Then
            Do While lbxBands.Items.Count > 0
                lbxBands.Items.RemoveAt(0)
            Loop
            gIndexVal.NumBands = 0
            ReDim Preserve gBandStartArray(gIndexVal.NumBands)
            ReDim Preserve gBandEndArray(gIndexVal.NumBands)
        End If
    End Sub
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        tbNumerator.Text = Str(gIndexVal.RatioNumerator)
        tbDenominator.Text = Str(gIndexVal.RatioDenominator)
        tbBandX.Text = Str(gIndexVal.NormDiffX)
        tbBandY.Text = Str(gIndexVal.NormDiffY)
        tbBand1.Text = Str(gIndexVal.Band1)
        tbBand2.Text = Str(gIndexVal.Band2)
        tbBand3.Text = Str(gIndexVal.Band3)
        tbBand4.Text = Str(gIndexVal.Band4)
        lbxOp1.SelectedIndex = gIndexVal.Op1
        lbxOp2.SelectedIndex = gIndexVal.Op2
        lbxOp3.SelectedIndex = gIndexVal.Op3
        tbDerivative.Text = Str(gIndexVal.Derivative)
        tbIntegral.Text = Str(gIndexVal.Integral)
        tbAverage.Text = Str(gIndexVal.Average)

        ' RECONCILE gUseAverage FLAGS
        rbRatioAverage.Checked = (gUseAverageArray(0))
        rbRatioIntegral.Checked = Not (gUseAverageArray(0))

        rbNormDiffAverage.Checked = (gUseAverageArray(1))
        rbNormDiffIntegral.Checked = Not (gUseAverageArray(1))

        rbExperAverage.Checked = (gUseAverageArray(2))
        rbExperIntegral.Checked = Not (gUseAverageArray(2))

        ' Changing the spinner raises udNumBands_ValueChanged, which builds the band list to match
        ' the saved count.
        udNumBands.Value = CDec(gIndexVal.NumBands)
        tcIndex.SelectedIndex = ourPageIndex

        btnOK.Focus()
        ' The position is built from the form's and button's coordinates, offset 10 pixels right
        ' and 10 below the OK button.
        Bitsy.SetCursorPos(Left + btnOK.Left + 10, Top + btnOK.Bottom + 10)
        Cursor.Current = Cursors.Default()
    End Sub
    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Try
            ' Val returns a Double, so the Try catches a failed narrowing into the field's type
            ' and stores 0 instead.
            gIndexVal.RatioNumerator = Val(tbNumerator.Text)
        Catch aExcept As Exception
            gIndexVal.RatioNumerator = 0
        End Try
        Try
            gIndexVal.RatioDenominator = Val(tbDenominator.Text)
        Catch aExcept As Exception
            gIndexVal.RatioDenominator = 0
        End Try
        Try
            gIndexVal.NormDiffX = Val(tbBandX.Text)
        Catch aExcept As Exception
            gIndexVal.NormDiffX = 0
        End Try
        Try
            gIndexVal.NormDiffY = Val(tbBandY.Text)
        Catch aExcept As Exception
            gIndexVal.NormDiffY = 0
        End Try
        Try
            gIndexVal.Band1 = Val(tbBand1.Text)
        Catch aExcept As Exception
            gIndexVal.Band1 = 0
        End Try
        Try
            gIndexVal.Band2 = Val(tbBand2.Text)
        Catch aExcept As Exception
            gIndexVal.Band2 = 0
        End Try
        Try
            gIndexVal.Band3 = Val(tbBand3.Text)
        Catch aExcept As Exception
            gIndexVal.Band3 = 0
        End Try
        Try
            gIndexVal.Band4 = Val(tbBand4.Text)
        Catch aExcept As Exception
            gIndexVal.Band4 = 0
        End Try
        ' A list with no selection stores -1.
        gIndexVal.Op1 = lbxOp1.SelectedIndex
        gIndexVal.Op2 = lbxOp2.SelectedIndex
        gIndexVal.Op3 = lbxOp3.SelectedIndex
        Try
            gIndexVal.Derivative = Val(tbDerivative.Text)
        Catch aExcept As Exception
            gIndexVal.Derivative = 0
        End Try
        Try
            gIndexVal.Integral = Val(tbIntegral.Text)
        Catch aExcept As Exception
            gIndexVal.Integral = 0
        End Try
        Try
            gIndexVal.Average = Val(tbAverage.Text)
        Catch aExcept As Exception
            gIndexVal.Average = 0
        End Try
        gUseAverageArray(0) = rbRatioAverage.Checked
        gUseAverageArray(1) = rbNormDiffAverage.Checked
        gUseAverageArray(2) = rbExperAverage.Checked
        ' WriteIni runs only after every global has been refreshed from the controls.
        WriteIni()
        ourPageIndex = tcIndex.SelectedIndex
        ' Setting DialogResult closes the dialog when it is shown modally.
        Me.DialogResult = DialogResult.OK
    End Sub

    Private Sub Button_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles btnCancel.KeyPress, btnOK.KeyPress
        ' Keys.Escape (27) and Keys.Enter (13) equal the character codes of the Escape and
        ' carriage-return keys, so Asc can be compared with them directly.
        Select Case Asc(e.KeyChar)
            Case Keys.Escape
                Me.DialogResult = DialogResult.Cancel
            Case Keys.Enter
                ' Enter follows the focused button, so Enter on Cancel never commits.
                If btnCancel.Focused Then
                    Me.DialogResult = DialogResult.Cancel
                ElseIf btnOK.Focused Then
                    btnOK_Click(sender, e)
                End If
        End Select
    End Sub

    Private Sub NonButton_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles lbxBands.KeyPress, udNumBands.KeyPress, tbxBandStart.KeyPress, tbxBandEnd.KeyPress, tbBandY.KeyPress, tbBandX.KeyPress, tbBand4.KeyPress, tbBand3.KeyPress, tbBand2.KeyPress, tbBand1.KeyPress, rbRatioIntegral.KeyPress, rbRatioAverage.KeyPress, tbNumerator.KeyPress, tbDenominator.KeyPress, rbNormDiffAverage.KeyPress, rbNormDiffIntegral.KeyPress, rbExperAverage.KeyPress, rbExperIntegral.KeyPress, tbAverage.KeyPress, tbIntegral.KeyPress, tbDerivative.KeyPress, lbxOp1.KeyPress, lbxOp2.KeyPress, lbxOp3.KeyPress
        Select Case Asc(e.KeyChar)
            Case Keys.Escape
                Me.DialogResult = DialogResult.Cancel
            Case Keys.Enter
                ' Enter in any editing control commits the whole dialog, the same as pressing OK.
                btnOK_Click(sender, e)
        End Select
    End Sub

    Protected Overrides Sub OnKeyPress(ByVal e As KeyPressEventArgs)
        Select Case Asc(e.KeyChar)
            Case Keys.Escape
                Me.DialogResult = DialogResult.Cancel
            Case Keys.Enter
                ' Form-level fallback with the same Escape and Enter mapping, passing the form as
                ' sender.
                btnOK_Click(Me, e)
        End Select
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.DialogResult = DialogResult.Cancel
    End Sub

End Class
End Namespace
