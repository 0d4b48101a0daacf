' Runs a modal dialog that picks two scan buffers from gMainForm.dgScanBuffers, tags each as raw,
' reference or reflectance, and hands them to MATHUTIL.ProcessMathFiles for add, subtract,
' multiply, divide or transform. Each math button checks that both text boxes hold a selection,
' sets gMathOp, copies names and types into Spectra(1) and Spectra(2) through SetupSpectra, then
' calls ProcessMathFiles. The chosen buffer IDs and data types are Shared, so they survive across
' dialog instances; OnLoad restores the last choices from them and the constructor restores the
' radio buttons. Key handlers map Escape to cancel and Enter to the focused control's click.
Namespace UsDcCfv1_6
Public Class BiFileMathDlg
    ''' <summary>
    ''' Shared, so the last chosen buffer ID persists after this dialog closes; -1 means no buffer
    ''' has been selected yet and makes OnLoad show an empty selection.
    ''' </summary>
    Private Shared ourFile1ID As Short = -1
    Private Shared ourFile1DataType As Short
    Private Shared ourFile2ID As Short = -1
    Private Shared ourFile2DataType As Short

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        btnMath2Cancel.DialogResult = DialogResult.Cancel
        ' Centres the dialog on gMainForm. For example, a main form 640 wide and this form 554
        ' wide give a left edge 320 - 277 = 43 pixels right of the main form's left edge.
        Me.StartPosition = FormStartPosition.Manual
        Me.Location = New Point(gMainForm.Left + (gMainForm.Size.Width / 2) - (Me.Size.Width / 2), gMainForm.Top + (gMainForm.Size.Height / 2) - (Me.Size.Height / 2))
        Cursor.Current = Cursors.Default
        ' Puts the mouse pointer 10 pixels right of the Cancel button's left edge and 10 below its
        ' bottom, offset by the form's Left and Top (title bar and border are not counted).
        Dim x As Integer = btnMath2Cancel.Left + Me.Left + 10
        Dim y As Integer = btnMath2Cancel.Bottom + Me.Top + 10
        Bitsy.SetCursorPos(x, y)

        '       This is very dubious logic
        If ourFile1DataType = 0 Then ourFile1DataType = gkRawSpectra
        If ourFile2DataType = 0 Then ourFile2DataType = gkRawSpectra

        ' Restores the radio buttons from the type kept by the last SetupSpectra call; a value
        ' matching no case leaves every button in the group unchanged.
        Select Case ourFile1DataType
            Case gkRawSpectra
                rbFile1Raw.Checked = True
            Case gkReferenceSpectra
                rbFile1Reference.Checked = True
            Case gkReflectanceSpectra
                rbFile1Reflectance.Checked = True
        End Select

        Select Case ourFile2DataType
            Case gkRawSpectra
                rbFile2Raw.Checked = True
            Case gkReferenceSpectra
                rbFile2Reference.Checked = True
            Case gkReflectanceSpectra
                rbFile2Reflectance.Checked = True
        End Select

    End Sub

    Private Sub btnMath2Add_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMath2Add.Click

        ' Order matters: gMathOp and the Spectra entries are set before ProcessMathFiles is
        ' called, so that call sees this button's operation and the current names and types.
        If ValidateFiles() Then
            gMathOp = EUniSpecMath.eAdd
            SetupSpectra()
            MATHUTIL.ProcessMathFiles()
        End If

    End Sub

    Private Sub btnMath2Subtract_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMath2Subtract.Click

        If ValidateFiles() Then
            gMathOp = EUniSpecMath.eSubtract
            SetupSpectra()
            MATHUTIL.ProcessMathFiles()
        End If

    End Sub

    Private Sub btnMath2Multiply_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMath2Multiply.Click

        If ValidateFiles() Then
            gMathOp = EUniSpecMath.eMultiply
            SetupSpectra()
            MATHUTIL.ProcessMathFiles()
        End If

    End Sub

    Private Sub btnMath2Devide_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMath2Devide.Click

        If ValidateFiles() Then
            gMathOp = EUniSpecMath.eDevide
            SetupSpectra()
            MATHUTIL.ProcessMathFiles()
        End If

    End Sub

    Private Sub btnMath2Trans_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMath2Trans.Click

        ' The transform dialog is created even when validation fails, and is disposed at the end
        ' of the method on every path.
        Dim xform As New TransDlgForm
        Dim index As Integer
        Dim retCode As DialogResult

        If ValidateFiles() Then
            ' Prefills the transform dialog with the current gTransFormA, gTransFormB and
            ' gTransFormC values.
            xform.ABox.Text = gTransFormA.ToString
            xform.BBox.Text = gTransFormB.ToString
            xform.CBox.Text = gTransFormC.ToString

            retCode = xform.ShowDialog

            If retCode = Windows.Forms.DialogResult.OK Then
                gMathOp = EUniSpecMath.eTransform
                SetupSpectra()
                ' With coefficient A zero, row 1 of DataArray is cleared at indices 0 through 256,
                ' i.e. 257 entries; row 2 is handled the same way for B. This happens after
                ' SetupSpectra and before ProcessMathFiles.
                If gTransFormA = 0 Then
                    For index = 0 To 256
                        DataArray(1, index) = 0
                    Next
                End If
                If gTransFormB = 0 Then
                    For index = 0 To 256
                        DataArray(2, index) = 0
                    Next
                End If
                MATHUTIL.ProcessMathFiles()
            Else
                ' On any result other than OK no math runs and focus returns to the Transform
                ' button.
                btnMath2Trans.Focus()
            End If

        End If

        xform.Dispose()

    End Sub

    ''' <summary>
    ''' Copies the text box contents and the checked radio button of each group into Spectra(1) and
    ''' Spectra(2), also saving the types in the Shared fields for the next dialog instance.
    ''' </summary>
    Private Sub SetupSpectra()

        ' Cleared here because each math button calls this method once before ProcessMathFiles.
        gnValidSpectra = 0 ' Reinit validity checks since this is the first entry
        Spectra(1).FileName = tbFile1.Text
        Spectra(2).FileName = tbFile2.Text
        ' If no radio button in the group is checked, the previous Shared type is kept and used.
        If rbFile1Raw.Checked Then
            ourFile1DataType = gkRawSpectra
        ElseIf rbFile1Reference.Checked Then
            ourFile1DataType = gkReferenceSpectra
        ElseIf rbFile1Reflectance.Checked Then
            ourFile1DataType = gkReflectanceSpectra
        End If
        Spectra(1).SpectraType = ourFile1DataType

        If rbFile2Raw.Checked Then
            ourFile2DataType = gkRawSpectra
        ElseIf rbFile2Reference.Checked Then
            ourFile2DataType = gkReferenceSpectra
        ElseIf rbFile2Reflectance.Checked Then
            ourFile2DataType = gkReflectanceSpectra
        End If
        Spectra(2).SpectraType = ourFile2DataType

    End Sub

    Private Sub rbFile1Raw_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbFile1Raw.CheckedChanged

        ' Makes the three File 1 buttons mutually exclusive by hand; unchecking the others raises
        ' their CheckedChanged, which does nothing because they are then unchecked, so there is no
        ' recursion.
        If rbFile1Raw.Checked Then
            rbFile1Reference.Checked = False
            rbFile1Reflectance.Checked = False
        End If

    End Sub

    Private Sub rbFile1Reference_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbFile1Reference.CheckedChanged

        If rbFile1Reference.Checked Then
            rbFile1Raw.Checked = False
            rbFile1Reflectance.Checked = False
        End If

    End Sub

    Private Sub rbFile1Reflectance_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbFile1Reflectance.CheckedChanged

        If rbFile1Reflectance.Checked Then
            rbFile1Raw.Checked = False
            rbFile1Reference.Checked = False
        End If

    End Sub

    Private Sub rbFile2Raw_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbFile2Raw.CheckedChanged

        ' Same exclusion rule as for File 1, applied to the File 2 group.
        If rbFile2Raw.Checked Then
            rbFile2Reference.Checked = False
            rbFile2Reflectance.Checked = False
        End If

    End Sub

    Private Sub rbFile2Reference_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbFile2Reference.CheckedChanged

        If rbFile2Reference.Checked Then
            rbFile2Raw.Checked = False
            rbFile2Reflectance.Checked = False
        End If

    End Sub

    Private Sub rbFile2Reflectance_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbFile2Reflectance.CheckedChanged

        If rbFile2Reflectance.Checked Then
            rbFile2Raw.Checked = False
            rbFile2Reference.Checked = False
        End If

    End Sub

    ''' <summary>
    ''' Returns True only when both text boxes are non-empty; otherwise shows one message and
    ''' returns False.
    ''' </summary>
    Private Function ValidateFiles() As Boolean

        Dim file1 As String = tbFile1.Text
        Dim file2 As String = tbFile2.Text
        Dim errMsg As String
        ' Set to True when an error is found, the opposite of the function's result.
        Dim returnCode As Boolean = False

        errMsg = ""

        ' Both-empty is tested first so it gets its own message; for example, file1 "ID:2, a, b"
        ' with file2 "" gives "Please select second buffer."
        If file1 = "" And file2 = "" Then
            errMsg = "Please select first and second buffer."
            returnCode = True
        ElseIf file2 = "" Then
            errMsg = "Please select second buffer."
            returnCode = True
        ElseIf file1 = "" Then
            errMsg = "Please select first buffer."
            returnCode = True
        End If

        If returnCode Then
            MsgBox(errMsg, MsgBoxStyle.Exclamation, "UniSpec")
            Return False
        Else
            Return True
        End If

    End Function

    Protected Overrides Sub OnKeyPress(ByVal e As System.Windows.Forms.KeyPressEventArgs)
        '	Link the escape key to cancel
        Dim KeyAscii As Short = Asc(e.KeyChar)

        ' Compares the character code with Keys.Escape (27); setting DialogResult closes the form
        ' when it is shown with ShowDialog.
        Select Case KeyAscii
            Case Keys.Escape
                Me.DialogResult = DialogResult.Cancel
        End Select

    End Sub

    Private Sub Buttons_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles btnMath2Cancel.KeyPress, _
                                                                                                                    btnMath2Trans.KeyPress, _
                                                                                                                    btnMath2Devide.KeyPress, _
                                                                                                                    btnMath2Multiply.KeyPress, _
                                                                                                                    btnMath2Subtract.KeyPress, _
                                                                                                                    btnMath2Add.KeyPress, _
                                                                                                                    btnSelect1.KeyPress, _
                                                                                                                    btnSelect2.KeyPress
        '	Link the escape key to cancel and return key to OK
        Dim KeyAscii As Short = Asc(e.KeyChar)

        ' Enter (character 13, equal to Keys.Enter) runs the click handler of whichever button has
        ' focus, passing the key event through as the click's EventArgs.
        Select Case KeyAscii
            Case Keys.Escape
                Me.DialogResult = DialogResult.Cancel
            Case Keys.Enter
                ' Enter on Cancel closes the dialog with Cancel instead of running a handler.
                If btnMath2Cancel.Focused Then
                    Me.DialogResult = DialogResult.Cancel
                ElseIf btnMath2Add.Focused Then
                    btnMath2Add_Click(sender, e)
                ElseIf btnSelect1.Focused Then
                    btnSelect1_Click(sender, e)
                ElseIf btnSelect2.Focused Then
                    btnSelect2_Click(sender, e)
                ElseIf btnMath2Devide.Focused Then
                    btnMath2Devide_Click(sender, e)
                ElseIf btnMath2Multiply.Focused Then
                    btnMath2Multiply_Click(sender, e)
                ElseIf btnMath2Subtract.Focused Then
                    btnMath2Subtract_Click(sender, e)
                ElseIf btnMath2Trans.Focused Then
                    btnMath2Trans_Click(sender, e)
                End If

        End Select

    End Sub

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)

        Dim specName As String, fileName As String

        MyBase.OnLoad(e)

        ' Restores File 1 from the stored ID: column 3 of dgScanBuffers is the file name and
        ' column 4 the spectrum name, shown as e.g. "ID:3, scan.dat, leaf".
        If ourFile1ID = -1 Then
            udFirstBuf.Value = 0
            gBiMathNameArray(0) = ""
            tbFile1.Text = gBiMathNameArray(0)
        Else
            fileName = gMainForm.dgScanBuffers(ourFile1ID, 3).ToString
            ' A buffer that has since become empty resets the display and up-down to 0; ourFile1ID
            ' itself is left unchanged.
            If fileName = "" Then
                udFirstBuf.Value = 0
                gBiMathNameArray(0) = ""
                tbFile1.Text = gBiMathNameArray(0)
            Else
                specName = gMainForm.dgScanBuffers(ourFile1ID, 4).ToString
                gBiMathNameArray(0) = "ID:" & ourFile1ID & ", " & fileName & ", " & specName

                tbFile1.Text = gBiMathNameArray(0)
                udFirstBuf.Value = ourFile1ID
            End If
        End If

        ' Same restore logic for File 2, using gBiMathNameArray(1) and udSecondBuf.
        If ourFile2ID = -1 Then
            udSecondBuf.Value = 0
            gBiMathNameArray(1) = ""
            tbFile2.Text = gBiMathNameArray(1)
        Else
            fileName = gMainForm.dgScanBuffers(ourFile2ID, 3).ToString
            If fileName = "" Then
                udSecondBuf.Value = 0
                gBiMathNameArray(1) = ""
                tbFile2.Text = gBiMathNameArray(1)
            Else
                specName = gMainForm.dgScanBuffers(ourFile2ID, 4).ToString
                gBiMathNameArray(1) = "ID:" & ourFile2ID & ", " & fileName & ", " & specName

                tbFile2.Text = gBiMathNameArray(1)
                udSecondBuf.Value = ourFile2ID
            End If
        End If

        ' Starts keyboard focus on the first buffer selector.
        Me.ActiveControl = udFirstBuf
    End Sub

    Private Sub NonButton_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles rbFile1Reference.KeyPress, _
                                                                                                                        rbFile1Raw.KeyPress, _
                                                                                                                        rbFile1Reflectance.KeyPress, _
                                                                                                                        rbFile2Reference.KeyPress, _
                                                                                                                        rbFile2Raw.KeyPress, _
                                                                                                                        rbFile2Reflectance.KeyPress
        '	Link the escape key to cancel
        Dim KeyAscii As Short = Asc(e.KeyChar)
        ' Radio buttons only map Escape; Enter is not handled here.
        Select Case KeyAscii
            Case Keys.Escape
                Me.DialogResult = DialogResult.Cancel
        End Select
    End Sub
    Private Sub btnSelect1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelect1.Click
        ' The ID is stored before the emptiness check, so a rejected empty buffer's ID is still
        ' kept in ourFile1ID; tbFile1 keeps its previous text in that case.
        ourFile1ID = udFirstBuf.Value
        Dim fileName As String = gMainForm.dgScanBuffers(ourFile1ID, 3).ToString
        Dim specName As String
        If fileName = "" Then
            MsgBox("Buffer does not contain data. Please select another.", MsgBoxStyle.Exclamation, "UniSpec")
            udFirstBuf.Focus()
        Else
            specName = gMainForm.dgScanBuffers(ourFile1ID, 4).ToString
            ' gBiMathNameArray(0) mirrors the File 1 text box so other code can read the chosen
            ' name.
            gBiMathNameArray(0) = "ID:" & ourFile1ID & ", " & fileName & ", " & specName
            tbFile1.Text = gBiMathNameArray(0)
        End If
    End Sub
    Private Sub btnSelect2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelect2.Click
        ' Same selection rule as btnSelect1_Click, for the second buffer.
        ourFile2ID = udSecondBuf.Value
        Dim fileName As String = gMainForm.dgScanBuffers(ourFile2ID, 3).ToString
        Dim specName As String
        If fileName = "" Then
            MsgBox("Buffer does not contain data. Please select another.", MsgBoxStyle.Exclamation, "UniSpec")
            udSecondBuf.Focus()
        Else
            specName = gMainForm.dgScanBuffers(ourFile2ID, 4).ToString
            gBiMathNameArray(1) = "ID:" & ourFile2ID & ", " & fileName & ", " & specName
            tbFile2.Text = gBiMathNameArray(1)
        End If
    End Sub

    Private Sub udFirstBuf_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles udFirstBuf.KeyPress
        '	Link the escape key to cancel and return key to OK
        Dim KeyAscii As Short = Asc(e.KeyChar)

        Select Case KeyAscii
            Case Keys.Escape
                Me.DialogResult = DialogResult.Cancel
            ' Enter in the up-down selects the buffer at its current value, as if Select 1 were
            ' clicked.
            Case Keys.Enter
                btnSelect1_Click(sender, e)
        End Select

    End Sub

    Private Sub udSecondBuf_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles udSecondBuf.KeyPress
        '	Link the escape key to cancel and return key to OK
        Dim KeyAscii As Short = Asc(e.KeyChar)

        Select Case KeyAscii
            Case Keys.Escape
                Me.DialogResult = DialogResult.Cancel
            ' Enter in the second up-down selects that buffer through btnSelect2_Click.
            Case Keys.Enter
                btnSelect2_Click(sender, e)
        End Select

    End Sub
End Class
End Namespace
