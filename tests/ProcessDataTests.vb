''' <summary>The program with three buffers read from files: 0 (dark, zeros), 1 and 2.</summary>
Public Class ProcessDataFixture
    Implements IDisposable
    ''' <summary>
    ''' Buffer IDs returned by ReadData for the two data files; the math tests select these in their
    ''' dialogs.
    ''' </summary>
    Public ReadOnly First, Second As Integer

    Public Sub New()
        StartProgram()
        ' Read first so it lands in buffer 0, the dark slot, with both channels zero.
        ReadData(WriteSpu("dark.spu", Function(i) 0, Function(i) 0))
        ' Ch B rises as 100 + i and Ch A is a flat 200, so Ch B / Ch A at point 10 is 110 / 200 =
        ' 0.55.
        First = ReadData(WriteSpu("first.spu", AddressOf FirstB, Function(i) 200))
        ' Ch A is a flat 50 and Ch B cycles 0, 1, 2, 3, so every fourth point (0, 4, 8, ...) has a
        ' zero Ch B for the divide cases.
        Second = ReadData(WriteSpu("second.spu", AddressOf SecondB, Function(i) 50))
        ' The Scan Buffers tab: the Scan Graphs chart, when painted, reloads the shared spectra slots.
        Run(Sub() gMainForm.tcMain.SelectedIndex = 0)
    End Sub

    Public Shared Function FirstB(ByVal i As Integer) As Double
        Return 100 + i
    End Function

    Public Shared Function SecondB(ByVal i As Integer) As Double
        Return i Mod 4
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        StopProgram()
    End Sub
End Class

''' <summary>
''' xUnit builds a new instance per test but shares one fixture, so every test acts on the same
''' running program and its three buffers.
''' </summary>
Public Class ProcessDataTests
    Implements IClassFixture(Of ProcessDataFixture)
    Private ReadOnly myData As ProcessDataFixture

    Public Sub New(ByVal fixture As ProcessDataFixture)
        myData = fixture
    End Sub

    Private Function Result(ByVal i As Integer) As Single
        ' Math results are read from spectra slot 0 at point i.
        Return Run(Function() DataArray(0, i))
    End Function

    ''' <summary>Opens File > Process Data > (item) with both buffers selected as Ch B data.</summary>
    Private Function OpenMath(ByVal item As MenuItem) As BiFileMathDlg
        ' Callers close the returned dialog themselves, in a Finally block.
        Dim dlg As BiFileMathDlg = OpenDialog(Of BiFileMathDlg)(Sub() item.PerformClick())
        Run(Sub()
                dlg.udFirstBuf.Value = myData.First
                Click(dlg.btnSelect1)
                dlg.udSecondBuf.Value = myData.Second
                Click(dlg.btnSelect2)
                ' Raw on both sides means Ch B alone from each buffer, which the first cases below
                ' expect.
                dlg.rbFile1Raw.Checked = True
                dlg.rbFile2Raw.Checked = True
            End Sub)
        Return dlg
    End Function

    ''' <summary>Presses the button and closes the GraphDlg that shows the result; returns its title.</summary>
    Private Function Press(ByVal button As Button) As String
        Dim title As String = Nothing
        ' Registered before the click, since the click is what opens the GraphDlg; the handler
        ' keeps its title and dismisses it with OK.
        Answer(Of GraphDlg)(Sub(g)
                                title = g.Text
                                g.DialogResult = DialogResult.OK
                            End Sub)
        Run(Sub() Click(button))
        Return title
    End Function

    ''' <summary>Answers the next Transform dialog with these factors and OK.</summary>
    Private Shared Sub AnswerTransform(ByVal a As String, ByVal b As String, ByVal c As String)
        Answer(Of TransDlgForm)(Sub(t)
                                    t.ABox.Text = a
                                    t.BBox.Text = b
                                    t.CBox.Text = c
                                    Click(t.btnTransDlgOk)
                                End Sub)
    End Sub

    <Fact>
    Public Sub AddSubtractMultiplyDivideComputePointByPoint()
        Dim dlg As BiFileMathDlg = OpenMath(gMainForm.miProcessAdd)
        Try
            Assert.Equal("Math operation result", Press(dlg.btnMath2Add))
            ' Add at point 5: 105 + 1 = 106; subtract at 7: 107 - 3 = 104; multiply at 6: 106 * 2
            ' = 212.
            Assert.Equal(ProcessDataFixture.FirstB(5) + ProcessDataFixture.SecondB(5), Result(5))
            Press(dlg.btnMath2Subtract)
            Assert.Equal(ProcessDataFixture.FirstB(7) - ProcessDataFixture.SecondB(7), Result(7))
            Press(dlg.btnMath2Multiply)
            Assert.Equal(ProcessDataFixture.FirstB(6) * ProcessDataFixture.SecondB(6), Result(6))
            Press(dlg.btnMath2Devide)
            ' Divide at point 5: 105 / 1 = 105.
            Assert.Equal(CSng(ProcessDataFixture.FirstB(5) / ProcessDataFixture.SecondB(5)), Result(5))
            ' At point 4 the second Ch B is 0, and the result there is expected as 1 rather than a
            ' quotient.
            Assert.Equal(1.0F, Result(4))
            ' Ch B over the second buffer's Ch A: the zero Ch B points of the second buffer are no divisors.
            Run(Sub() dlg.rbFile2Reference.Checked = True)
            Press(dlg.btnMath2Devide)
            ' At point 4: 104 / 50 = 2.08.
            Assert.Equal(CSng(ProcessDataFixture.FirstB(4) / 50), Result(4))
            ' Ch B / Ch A of the first buffer over the second buffer's Ch A.
            Run(Sub() dlg.rbFile1Reflectance.Checked = True)
            Press(dlg.btnMath2Devide)
            ' At point 4: (104 / 200) / 50 = 0.0104, compared to six decimals.
            Assert.Equal(ProcessDataFixture.FirstB(4) / 200 / 50, Result(4), 6)
        Finally
            Run(Sub() dlg.Close())
        End Try
    End Sub

    <Fact>
    Public Sub TransformComputesLinearCombination()
        Dim dlg As BiFileMathDlg = OpenMath(gMainForm.miProcessTransform)
        ' An invalid factor A: ValidateChildren raises the validation message, and Cancel leaves
        ' without a result.
        Answer(Of TransDlgForm)(Sub(t)
                                    t.ABox.Text = "two"
                                    t.ValidateChildren()
                                    t.DialogResult = DialogResult.Cancel
                                End Sub)
        Run(Sub() Click(dlg.btnMath2Trans))
        Assert.Contains("Factor A must be a number.", SeenText())
        ' Registered before the Press below, which opens the next transform dialog.
        AnswerTransform("2", "3", "1.5")
        Try
            Assert.Equal("Math operation result", Press(dlg.btnMath2Trans))
            ' At point 9: 2 * 109 + 3 * 1 + 1.5 = 222.5.
            Assert.Equal(CSng(2 * ProcessDataFixture.FirstB(9) + 3 * ProcessDataFixture.SecondB(9) + 1.5), Result(9))
            ' The first buffer's Ch A plus 100 times the second buffer's Ch B / Ch A.
            Run(Sub()
                    dlg.rbFile1Reference.Checked = True
                    dlg.rbFile2Reflectance.Checked = True
                End Sub)
            AnswerTransform("1", "100", "0")
            Press(dlg.btnMath2Trans)
            ' At point 9: 200 + 100 * (1 / 50) = 202.
            Assert.Equal(200 + 100 * ProcessDataFixture.SecondB(9) / 50, Result(9), 4)
        Finally
            Run(Sub() dlg.Close())
        End Try
    End Sub

    <Fact>
    Public Sub AverageOfListedBuffersShowsMeanReflectance()
        Dim title As String = Nothing
        ' Both buffers are listed and the standard error option is cleared before OK.
        Answer(Of MultiFileMathDlg)(Sub(d)
                                        d.udMFilesBufID.Value = myData.First
                                        Click(d.btnMFileAdd)
                                        d.udMFilesBufID.Value = myData.Second
                                        Click(d.btnMFileAdd)
                                        d.chkbxStdError.Checked = False
                                        Click(d.btnMFileOk)
                                    End Sub)
        Answer(Of GraphDlg)(Sub(g)
                                title = g.Text
                                g.DialogResult = DialogResult.OK
                            End Sub)
        Run(Sub() gMainForm.miProcessAverage.PerformClick())
        Assert.Equal("Average Reflectance", title)
        ' The averaged buffer IDs are kept in the order they were added.
        Assert.Equal(New Short() {CShort(myData.First), CShort(myData.Second)}, Run(Function() gAverageIDArray))
        ' Mean reflectance at point 10, read from slot 2: (110 / 200 + 2 / 50) / 2 = (0.55 + 0.04)
        ' / 2 = 0.295.
        Assert.Equal(CSng((ProcessDataFixture.FirstB(10) / 200 + ProcessDataFixture.SecondB(10) / 50) / 2), Run(Function() DataArray(2, 10)), 5)
    End Sub

    ''' <summary>Opened over the Scan Graphs tab, whose chart is painted while the result shows.</summary>
    <Fact>
    Public Sub DerivativeOfCurrentBufferWithCursor()
        Dim marker As Integer = 0
        Dim drawn As Single = 0
        Answer(Of GraphDlg)(Sub(g)
                                ' Repaints the Scan Graphs chart while the result dialog is still
                                ' open, then reads what the main view slot holds at point 50.
                                gMainForm.pbScanChart.Refresh()
                                drawn = DataArray(gnMainViewSpectraNumber, 50)
                                ' A tap on the result picture is expected to set the cursor, seen
                                ' as gMarkerActive = -1 (True); Esc then closes the dialog.
                                Tap(g.pbxMathResult, 100, 50)
                                marker = gMarkerActive
                                Key(g, ChrW(27))
                            End Sub)
        Try
            Run(Sub()
                    ' Tab 1 is the Scan Graphs tab, and the derivative is taken of the buffer in
                    ' the current grid row.
                    gMainForm.tcMain.SelectedIndex = 1
                    gMainForm.dgScanBuffers.CurrentRowIndex = myData.First
                    gMainForm.miProcessDerivative.PerformClick()
                End Sub)
        Finally
            ' Back to tab 0 so the other tests find the Scan Buffers tab the fixture selected.
            Run(Sub() gMainForm.tcMain.SelectedIndex = 0)
        End Try
        Assert.Contains("Derivative of Buffer ID: " & myData.First, SeenText())
        Assert.Equal(-1, marker)
        ' The file's wavelengths step by 3.3 nm and Ch B rises by 1 per point, so its derivative
        ' is 1 / 3.3, about 0.303.
        Assert.Equal(1 / 3.3, drawn, 3)
    End Sub
End Class
