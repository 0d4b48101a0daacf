''' <summary>The program with buffer 0 read from a dark file and buffers 1-3 from data files.</summary>
Public Class BufferFixture
    Implements IDisposable

    Public Sub New()
        StartProgram()
        ' Buffer 0 comes from this dark file. The first function gives each sample's data value
        ' and the second its reference, as the tabbed case below shows: data 300 + i reads back
        ' 305 at index 5, with reference 4000.
        ReadData(WriteSpu("bdark.spu", Function(i) 10, Function(i) 20))
        For n As Integer = 1 To 3
            ' A copy of n for the lambdas, so each is bound to this pass's value rather than to
            ' the loop variable. For data2.spu, sample i is 1000 + 200 + i, so sample 5 is 1205.
            Dim k As Integer = n
            ReadData(WriteSpu("data" & n & ".spu", Function(i) 1000 + 100 * k + i, Function(i) 4000))
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        StopProgram()
    End Sub
End Class

Public Class BufferTests
    Implements IClassFixture(Of BufferFixture)

    Public Sub New(ByVal fixture As BufferFixture)
        ' xUnit makes a new instance for each test, so every test begins on the first tab.
        Run(Sub() gMainForm.tcMain.SelectedIndex = 0)
    End Sub

    ''' <summary>
    ''' Reads a grid cell on the UI thread. As the tests use them, column 1 holds Data or RCF,
    ''' column 2 Yes or No for graphing, column 3 the scan time (empty for an empty buffer) and
    ''' column 4 the file name.
    ''' </summary>
    Private Shared Function Cell(ByVal row As Integer, ByVal column As Integer) As String
        Return Run(Function() gMainForm.dgScanBuffers(row, column).ToString())
    End Function

    Private Shared Sub SelectRow(ByVal row As Integer)
        ' The current row is the buffer that the menu items and buttons below act on.
        Run(Sub() gMainForm.dgScanBuffers.CurrentCell = New DataGridCell(row, 0))
    End Sub

    Private Shared Function DataPath() As String
        Return Run(Function() gstrDefaultDataPath)
    End Function

    <Fact>
    Public Sub ReadDataFillsNextBufferAndRefusesOtherFiles()
        ' The fixture read the dark file first, so data1.spu sits in row 1.
        Assert.Equal("data1.spu", Cell(1, 4))
        Assert.Equal("12/15/2026 10:00:00", Cell(1, 3))
        Assert.Equal(20.0F, Run(Function() DataArray(9, 5)))
        Dim junk As String = Path.Combine(AppDir, "junk.spu")
        File.WriteAllText(junk, "not a spectrum" & vbCrLf)
        ' The answer is queued before the click so that the answering timer finds it when the file
        ' dialog opens.
        AnswerFile(junk)
        Run(Sub() gMainForm.miFileRead.PerformClick())
        Assert.Contains("reading file", SeenText())
        ' The grid has 20 rows, and none may name the refused file.
        Assert.DoesNotContain(Enumerable.Range(0, 20), Function(r) Cell(r, 4) = "junk.spu")
        ' Columns parted by one tab, not the space and tab this program writes.
        Dim tabbed As String = WriteSpu("tabbed.spu", Function(i) 300 + i, Function(i) 4000)
        ' Rewrites the file so that its columns are parted by a tab alone.
        File.WriteAllText(tabbed, File.ReadAllText(tabbed).Replace(" " & vbTab, vbTab))
        Dim row As Integer = ReadData(tabbed)
        ' Copies the read scan into slot 1 of the spectra arrays. There sample 5 must be 300 + 5 =
        ' 305 and its reference 4000, which shows the single-tab columns were parsed.
        Run(Sub() CType(gScanData.GetScansAL()(row), ScansData.ScanObject).CopyToSpectraArrays(1, False))
        Assert.Equal(305.0F, Run(Function() DataArray(1, 5)))
        Assert.Equal(4000.0F, Run(Function() RefArray(1, 5)))
    End Sub

    <Fact>
    Public Sub SaveCurrentBufferWritesSpuAndRefusesEmptyBuffer()
        SelectRow(2)
        Dim target As String = Path.Combine(AppDir, "saved2.spu")
        ' Deleted first so that the reads below see only what this save wrote.
        File.Delete(target)
        AnswerFile(target)
        Run(Sub() gMainForm.miFileSaveOne.PerformClick())
        Dim text As String = File.ReadAllText(target)
        Assert.StartsWith("""File:", text)
        Assert.Contains("Number Scans:", text)
        Assert.Equal("saved2.spu", Cell(2, 4))
        ' Row 15 holds no scan after the fixture's four reads.
        SelectRow(15)
        Run(Sub() gMainForm.miFileSaveOne.PerformClick())
        Assert.Contains("May not save empty buffer.", SeenText())
    End Sub

    <Fact>
    Public Sub SaveAllBuffersWritesUnsavedWithPrefixAndPromptsOnExisting()
        ' An empty file name marks row 3 as unsaved, so Save All writes it. Rows 0 to 2 keep their
        ' names.
        Run(Sub() gMainForm.dgScanBuffers(3, 4) = "")
        ' Prefix "all" and index 7 give all00007.spu, with the index padded to five digits.
        Dim first As String = Path.Combine(DataPath(), "all00007.spu")
        File.Delete(first)
        Answer(Of SaveAllBufsDlg)(Sub(d)
                                      d.tbxFilePrefix.Text = "all"
                                      d.udFileIndex.Value = 7
                                      Click(d.btnSaveAllOk)
                                  End Sub)
        Run(Sub() gMainForm.miFileSaveAll.PerformClick())
        Assert.True(File.Exists(first))
        Assert.Equal("all00007.spu", Cell(3, 4))
        Assert.Contains("Save operation completed.", SeenText())
        ' Emptied again, row 3 now meets the file of the same name from the first save.
        Run(Sub() gMainForm.dgScanBuffers(3, 4) = "")
        Answer(Of SaveAllBufsDlg)(Sub(d)
                                      d.udFileIndex.Value = 7
                                      Click(d.btnSaveAllOk)
                                      ' No keeps the dialog open for another index; then Cancel.
                                      d.DialogResult = DialogResult.Cancel
                                  End Sub)
        ' This answer is queued behind the dialog's answer. The OK click opens the overwrite
        ' prompt while the action is still inside Click, the next tick answers it No, and then the
        ' action's last line cancels.
        Answer(Of Form)(Sub(f) f.DialogResult = DialogResult.No)
        Run(Sub() gMainForm.miFileSaveAll.PerformClick())
        Assert.Contains("same sequence name exists", SeenText())
        ' Declining the overwrite and then cancelling leaves row 3 unnamed.
        Assert.Equal("", Cell(3, 4))
    End Sub

    <Fact>
    Public Sub ToggleRcfAndGraphKeepTheirLimits()
        SelectRow(0)
        Run(Sub() Click(gMainForm.btnToggleRCF))
        ' Row 0 holds the dark scan, which may not become the RCF.
        Assert.Contains("Can not use Dark scan as RCF.", SeenText())
        SelectRow(2)
        Run(Sub() Click(gMainForm.btnToggleRCF))
        Assert.Equal("RCF", Cell(2, 1))
        ' gCurrentRcfID follows the toggles: it holds the row's ID while that row is the RCF, and
        ' -1 when no row is.
        Assert.Equal(2S, Run(Function() gCurrentRcfID))
        Run(Sub() Click(gMainForm.btnToggleRCF))
        Assert.Equal("Data", Cell(2, 1))
        Assert.Equal(-1S, Run(Function() gCurrentRcfID))
        SelectRow(18)
        Run(Sub() Click(gMainForm.btnToggleGraph))
        Assert.Contains("Can not graph an empty buffer.", SeenText())
        ' Giving rows 4 to 11 a scan time lets them be graphed like filled buffers, so rows 1 to 9
        ' can all be asked for below.
        Run(Sub()
                For r As Integer = 4 To 11
                    gMainForm.dgScanBuffers(r, 3) = "12/15/2026 11:00:00"
                Next
            End Sub)
        For r As Integer = 1 To 9
            SelectRow(r)
            If Cell(r, 2) = "No" Then Run(Sub() Click(gMainForm.btnToggleGraph))
        Next
        ' Nine rows were asked for, but only eight show Yes, so turning on a ninth turned another
        ' off.
        Assert.Equal(8, Enumerable.Range(0, 20).Count(Function(r) Cell(r, 2) = "Yes"))
        ' Row 1 went off for row 9; graphed again, it stays on and the lowest other row goes off.
        SelectRow(1)
        Run(Sub() Click(gMainForm.btnToggleGraph))
        Assert.Equal("Yes", Cell(1, 2))
        Assert.Equal("No", Cell(2, 2))
    End Sub

    <Fact>
    Public Sub EraseCurrentAllOrAskPerUnsavedBuffer()
        ReadData(WriteSpu("erase1.spu", Function(i) 5, Function(i) 6))
        ' The last row with that name, which is the one this read filled.
        Dim row As Integer = Enumerable.Range(0, 20).Last(Function(r) Cell(r, 4) = "erase1.spu")
        SelectRow(row)
        ' Making it the RCF lets the erase below show that erasing the RCF buffer resets
        ' gCurrentRcfID to -1.
        Run(Sub() Click(gMainForm.btnToggleRCF))
        Answer(Of EraseBufsDlg)(Sub(d)
                                    d.rbOneBuffer.Checked = True
                                    Click(d.btnEBufsOK)
                                End Sub)
        Run(Sub() Click(gMainForm.btnEraseBuffers))
        Assert.Equal("", Cell(row, 3))
        Assert.Equal(-1S, Run(Function() gCurrentRcfID))
        ' Clearing row 1's name makes it unsaved, so the per-buffer erase asks about it.
        Run(Sub() gMainForm.dgScanBuffers(1, 4) = "")
        ' -1 is True in VB. Erasing the dark buffer must turn it off.
        Run(Sub() gDarkCorrectionOn = -1)
        Answer(Of EraseBufsDlg)(Sub(d)
                                    d.rbUserSave.Checked = True
                                    Click(d.btnEBufsOK)
                                End Sub)
        ' Cancel on the save prompt for buffer 1 stops the erase at that buffer.
        Answer(Of Form)(Sub(f) f.DialogResult = DialogResult.Cancel)
        Run(Sub() Click(gMainForm.btnEraseBuffers))
        Assert.Contains("Do you wish to save buffer ID=1", SeenText())
        Assert.Contains("Not all buffers erased.", SeenText())
        Assert.NotEqual("", Cell(1, 3))
        ' Buffer 0, saved, went before the prompt for buffer 1: dark correction is off.
        Assert.Equal("", Cell(0, 3))
        Assert.Equal(0, Run(Function() CInt(gDarkCorrectionOn)))
        Answer(Of EraseBufsDlg)(Sub(d)
                                    d.rbEraseAll.Checked = True
                                    Click(d.btnEBufsOK)
                                End Sub)
        Answer(Of Form)(Sub(f) f.DialogResult = DialogResult.Yes)
        Run(Sub() Click(gMainForm.btnEraseBuffers))
        ' Yes to the confirmation empties all 20 rows.
        Assert.Contains("Are you sure?", SeenText())
        Assert.All(Enumerable.Range(0, 20), Sub(r) Assert.Equal("", Cell(r, 3)))
        ' Put the fixture's buffers back for the other tests.
        ReadData(Path.Combine(AppDir, "bdark.spu"))
        For n As Integer = 1 To 3
            ReadData(Path.Combine(AppDir, "data" & n & ".spu"))
        Next
    End Sub
End Class
