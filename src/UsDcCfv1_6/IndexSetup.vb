' A settings dialog for index parameters. OnLoad copies values from the shared gIndexVal,
' gUseAverageArray and band arrays into its controls, and btnOK_Click copies them back and then
' calls WriteIni. Band start and end values are the exception: they are written into
' gBandStartArray and gBandEndArray as soon as the text changes, so Cancel does not roll them
' back. The band count spinner keeps the list box items and both band arrays the same length, and
' the arrays are indexed by list position. Escape cancels and Enter commits from any control.
Namespace UsDcCfv1_6
Public Class IndexSetup
    ''' <summary>
    ''' Shared across instances, so the chosen tab is restored the next time the dialog opens; it is
    ''' saved only on OK.
    ''' </summary>
    Private Shared ourPageIndex As Short

    Public Sub New()
        MyBase.New()

        InitializeComponent()
    End Sub

    Private Sub tbxBandStart_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tbxBandStart.TextChanged
        Dim i As Short
        Dim badVal As Single
        Try
            badVal = Val(tbxBandStart.Text)
            ' Negative input such as "-5" is stored as 1, but text with no leading number such as
            ' "abc" gives Val 0 and is stored as 0.
            If badVal < 0 Then badVal = 1 ' can't be below zero
        Catch bv As System.Exception
            badVal = 1
        End Try

        ' The list index doubles as the array index, which relies on udNumBands_ValueChanged
        ' keeping the list and arrays in step.
        If lbxBands.SelectedIndex > -1 Then
            i = lbxBands.SelectedIndex
            gBandStartArray(i) = badVal
        End If

    End Sub

    Private Sub tbxBandEnd_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tbxBandEnd.TextChanged
        Dim i As Short
        Dim badVal As Single
        Try
            badVal = Val(tbxBandEnd.Text)
            ' Same rule as for the start value: negatives become 1.
            If badVal < 0 Then badVal = 1 ' can't be below zero
        Catch bv As System.Exception
            badVal = 1
        End Try

        If lbxBands.SelectedIndex > -1 Then
            i = lbxBands.SelectedIndex
            gBandEndArray(i) = badVal
        End If
    End Sub

    Private Sub lbxBands_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbxBands.SelectedIndexChanged

        Dim bandIndex As Short
        bandIndex = lbxBands.SelectedIndex
        If bandIndex < 0 Then Exit Sub

        ' Setting Text raises the TextChanged handlers, which write the CleanSingle-formatted
        ' values back into the same array slots.
        tbxBandStart.Text = CleanSingle(gBandStartArray(bandIndex))
        tbxBandEnd.Text = CleanSingle(gBandEndArray(bandIndex))

    End Sub

    Private Sub udNumBands_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles udNumBands.ValueChanged
        Dim i As Integer
        Dim newVal As Integer
        Try
            newVal = Convert.ToInt32(udNumBands.Value)
            If newVal < 0 Then
                newVal = 0
            End If
        Catch se As System.Exception
            ' this exception came from some smarmy editing 
            Exit Sub
        End Try
        ' Assigning Value re-raises this handler with the capped number before this call finishes.
        If newVal > 100 Then
            udNumBands.Value = CleanInt(100)
        End If
        'trap trouble that sometime occurs  at program startup
        If newVal <> 0 Then
            If newVal <> lbxBands.Items.Count Then
                gIndexVal.NumBands = newVal
                ' ReDim Preserve to NumBands gives indices 0..NumBands, one more slot than the
                ' list box has items; existing values are kept.
                ReDim Preserve gBandStartArray(gIndexVal.NumBands)
                ReDim Preserve gBandEndArray(gIndexVal.NumBands)
            End If


            ' Growing from 3 to 5 items adds "Band4" and "Band5", so names are one-based while
            ' indices are zero-based.
            If lbxBands.Items.Count < gIndexVal.NumBands Then
                ' add band(s) to listbox
                For i = lbxBands.Items.Count + 1 To gIndexVal.NumBands
                    lbxBands.Items.Add("Band" & CleanInt(i))
                Next
            Else
                ' take away band(s) from listbox
                For i = gIndexVal.NumBands To lbxBands.Items.Count - 1
                    ' Going from 5 items to 2, the loop runs for i = 2, 3, 4 and removes index 2
                    ' each time, leaving two items.
                    lbxBands.Items.RemoveAt(gIndexVal.NumBands)
                Next
            End If
        End If

        ' At zero the earlier block is skipped, so the list is cleared here and each array shrinks
        ' to a single slot.
        If udNumBands.Value = 0 Then
            ' clean up Listbox
            While lbxBands.Items.Count > 0
                lbxBands.Items.RemoveAt(0)
            End While
            gIndexVal.NumBands = 0
            ReDim Preserve gBandStartArray(gIndexVal.NumBands)
            ReDim Preserve gBandEndArray(gIndexVal.NumBands)
        End If

    End Sub


    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        ' Str puts a leading space before non-negative numbers; Val ignores it when the value is
        ' read back.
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

        ' A nonzero entry selects Average for that index type; otherwise its Integral button is
        ' checked.
        rbRatioAverage.Checked = (gUseAverageArray(0) <> 0)
        rbRatioIntegral.Checked = Not (gUseAverageArray(0) <> 0)
        rbNormDiffAverage.Checked = (gUseAverageArray(1) <> 0)
        rbNormDiffIntegral.Checked = Not (gUseAverageArray(1) <> 0)
        rbExperAverage.Checked = (gUseAverageArray(2) <> 0)
        rbExperIntegral.Checked = Not (gUseAverageArray(2) <> 0)

        ' Setting the spinner runs udNumBands_ValueChanged, which fills lbxBands and resizes the
        ' band arrays.
        udNumBands.Value = gIndexVal.NumBands


        tcIndex.SelectedIndex = ourPageIndex

        btnOK.Focus()
        ' Form position plus the button's client offset, plus 10 pixels each way, puts the cursor
        ' just inside and below the OK button.
        Dim x As Integer = Me.Left + btnOK.Left + 10
        Dim y As Integer = Me.Top + btnOK.Bottom + 10
        Bitsy.SetCursorPos(x, y)
        Cursor.Current = Cursors.Default
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOK.Click

        ' Each field has its own Try, so one failure falls back to 0 for that field only and the
        ' rest are still copied.
        Try
            gIndexVal.RatioNumerator = Val(tbNumerator.Text)
        Catch
            gIndexVal.RatioNumerator = 0
        End Try
        Try
            gIndexVal.RatioDenominator = Val(tbDenominator.Text)
        Catch
            gIndexVal.RatioDenominator = 0
        End Try
        Try
            gIndexVal.NormDiffX = Val(tbBandX.Text)
        Catch
            gIndexVal.NormDiffX = 0
        End Try
        Try
            gIndexVal.NormDiffY = Val(tbBandY.Text)
        Catch
            gIndexVal.NormDiffY = 0
        End Try
        Try
            gIndexVal.Band1 = Val(tbBand1.Text)
        Catch
            gIndexVal.Band1 = 0
        End Try
        Try
            gIndexVal.Band2 = Val(tbBand2.Text)
        Catch
            gIndexVal.Band2 = 0
        End Try
        Try
            gIndexVal.Band3 = Val(tbBand3.Text)
        Catch
            gIndexVal.Band3 = 0
        End Try
        Try
            gIndexVal.Band4 = Val(tbBand4.Text)
        Catch
            gIndexVal.Band4 = 0
        End Try
        gIndexVal.Op1 = lbxOp1.SelectedIndex
        gIndexVal.Op2 = lbxOp2.SelectedIndex
        gIndexVal.Op3 = lbxOp3.SelectedIndex

        Try
            gIndexVal.Derivative = Val(tbDerivative.Text)
        Catch
            gIndexVal.Derivative = 0
        End Try
        Try
            gIndexVal.Integral = Val(tbIntegral.Text)
        Catch
            gIndexVal.Integral = 0
        End Try
        Try
            gIndexVal.Average = Val(tbAverage.Text)
        Catch
            gIndexVal.Average = 0
        End Try

        ' Only the Average buttons are stored; each Integral button is inferred as its opposite
        ' when the dialog next loads.
        gUseAverageArray(0) = rbRatioAverage.Checked
        gUseAverageArray(1) = rbNormDiffAverage.Checked
        gUseAverageArray(2) = rbExperAverage.Checked

        ' The shared values are all updated before WriteIni runs.
        WriteIni()

        ourPageIndex = tcIndex.SelectedIndex

        ' When the form is shown with ShowDialog, setting DialogResult closes it and returns OK.
        DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub Button_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs) _
       Handles btnOK.KeyPress, btnCancel.KeyPress
        ' Escape (27) and Enter (13) are compared by character code.
        Dim n As Integer = Asc(e.KeyChar)
        If n = Keys.Escape Then
            DialogResult = Windows.Forms.DialogResult.Cancel
        ElseIf n = Keys.Enter Then
            ' Enter on the focused Cancel button cancels, while Enter on OK runs the same commit
            ' as a click.
            If btnCancel.Focused Then
                DialogResult = Windows.Forms.DialogResult.Cancel
            ElseIf btnOK.Focused Then
                btnOK_Click(sender, e)
            End If
        End If
    End Sub

    Private Sub NonButton_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs) _
       Handles tbxBandEnd.KeyPress, tbxBandStart.KeyPress, udNumBands.KeyPress, rbExperAverage.KeyPress, _
       rbExperIntegral.KeyPress, rbNormDiffAverage.KeyPress, rbNormDiffIntegral.KeyPress, _
       tbAverage.KeyPress, tbBand1.KeyPress, tbBand2.KeyPress, tbBand3.KeyPress, _
       tbBand4.KeyPress, tbDenominator.KeyPress, tbDerivative.KeyPress, tbIntegral.KeyPress, _
       tbNumerator.KeyPress, tbBandY.KeyPress, tbBandX.KeyPress, rbRatioAverage.KeyPress, _
       rbRatioIntegral.KeyPress, lbxBands.KeyPress, lbxOp1.KeyPress, lbxOp2.KeyPress, lbxOp3.KeyPress
        Dim n As Integer = Asc(e.KeyChar)
        If n = Keys.Escape Then
            DialogResult = Windows.Forms.DialogResult.Cancel
        ElseIf n = Keys.Enter Then
            ' Enter in any input control commits the whole dialog, not just that field.
            btnOK_Click(sender, e)
        End If
    End Sub

    Protected Overrides Sub OnKeyPress(ByVal e As System.Windows.Forms.KeyPressEventArgs)
        Dim n As Integer = Asc(e.KeyChar)
        If n = Keys.Escape Then
            DialogResult = Windows.Forms.DialogResult.Cancel
        ElseIf n = Keys.Enter Then
            ' Form-level fallback with the same Escape and Enter handling, passing the form itself
            ' as sender.
            btnOK_Click(Me, e)
        End If
    End Sub
    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' Only sets the result; band start and end edits already in the shared arrays stay
        ' changed.
        DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub
End Class
End Namespace
