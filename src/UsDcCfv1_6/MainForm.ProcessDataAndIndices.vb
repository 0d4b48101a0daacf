' Menu and control handlers on the main form that work over the scan buffer list. Each row of
' dgScanBuffers matches the entry at the same index in gScanData's scan ArrayList: column 3 holds
' a date, and an empty date means the row has no data; column 4 holds the saved file name, and an
' empty name means the scan is unsaved. The processing handlers copy a scan into the shared
' Spectra, DataArray and WaveArray slots, run BinInterpolate and ApplyRCF when those options are
' set, then compute a result and show it in a dialog or chart. BuildKineticsTable repeats that
' preparation for rows 1 to gCurrentScanBufferID and stores each row's index results in global
' arrays and in gKineticsData's table. The index setup and option handlers either rebuild that
' table at once or set gRefreshIndices to defer the rebuild.
Imports System.Threading
Imports System.IO
Imports System.IO.StreamReader
Imports System.IO.StreamWriter
Imports System.Math
Imports System.Drawing.Color
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports Microsoft.VisualBasic.ControlChars
Imports OpenNETCF.IO.Serial
Imports OpenNETCF.Win32
Imports GPS.Net
Imports GPS.Net.Core


Namespace UsDcCfv1_6
Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

#Region " tcMain"

    ''' <summary>
    ''' Lists each ID in gAverageIDArray whose row has a date, so ID 4 dated D and named N shows as
    ''' "ID:4, D, N". On OK it averages the buffers in gAverageNameArray, passing
    ''' gCurrentScanBufferID as a Short.
    ''' </summary>
    Private Sub miProcessAverage_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles miProcessAverage.Click
        'do multi buffer, average, dialog
        Dim davgform1 As New MultiFileMathDlg()
        Dim sID, sDate, sName As String
        Dim i As Integer
        'add data to listbox
        If IsNothing(gAverageIDArray) = False Then
            If gAverageIDArray.Length > 0 Then
                For i = 0 To gAverageIDArray.Length - 1
                    'write to listbox
                    sDate = gMainForm.dgScanBuffers(gAverageIDArray(i), 3).ToString()
                    ' Rows with no date hold no scan and are left out of the list.
                    If sDate <> "" Then
                        sName = gMainForm.dgScanBuffers(gAverageIDArray(i), 4).ToString()
                        sID = "ID:" & gAverageIDArray(i) & ", " & sDate & ", " & sName
                        davgform1.lbxMFiles.Items.Add(sID)
                    End If
                Next i
            End If
        End If
        davgform1.chkbxStdError.Checked = gDlgShowStdError
        Dim result As DialogResult = davgform1.ShowDialog()
        If result = DialogResult.OK Then
            'begin processing specified buffers
            AverageBuffers(gAverageNameArray, CShort(gCurrentScanBufferID))
        End If
        ' The cursor is reset whether or not OK was chosen.
        Cursor.Current = Cursors.Default

    End Sub

    'use sc ID given to get empty buffer in sc list
    Function GetEmptyBuffer(ByVal aCurrentRow As Integer) As Integer
        Dim myArryLstData As ArrayList = gScanData.GetScansAL
        'sc array offset by 1 from data grid
        If aCurrentRow > gCurrentScanBufferID Then
            'on last scan, begin search at top of grid
            If gCurrentScanBufferID = 0 Then
                aCurrentRow = 1
            Else
                'none above, init search at last plus 1 (skip current)
                aCurrentRow = gCurrentScanBufferID
            End If
        End If
        ' Only this one row is tested. For example, row 7 with gCurrentScanBufferID 5 is clamped
        ' to 5; if row 5 has a date, the result is 6 when the scan list has more than 6 entries,
        ' otherwise -1.
        Dim strDate As String = dgScanBuffers(aCurrentRow, 3).ToString()
        If strDate = "" Then
            'found empty buffer, return it
            GetEmptyBuffer = aCurrentRow
        ElseIf gCurrentScanBufferID + 1 < myArryLstData.Count Then
            'no empty buffer found, return last index
            GetEmptyBuffer = gCurrentScanBufferID + 1
        Else
            ' -1 means the scan list has no entry past gCurrentScanBufferID, so callers must check
            ' for it before using the result as an index.
            GetEmptyBuffer = -1
        End If

    End Function

    ''' <summary>
    ''' Runs only when gVisualizeScan is set. It marks aBufID visible with "Yes" in column 2, then
    ''' either clears every other Yes or caps how many are on. It then redraws the scan chart and
    ''' switches to the first graph tab.
    ''' </summary>
    Public Sub ApplyGraphOptions(ByVal aBufID As Integer)
        Dim myArryLstData As ArrayList = gScanData.GetScansAL
        Dim i, numOn As Integer
        'check yes for scan
        Dim lastYesIndx As Integer
        lastYesIndx = -1
        If gVisualizeScan = True Then
            gMainForm.dgScanBuffers(aBufID, 2) = "Yes"
            For i = 0 To myArryLstData.Count - 1
                ' With gDoNotOverlay set, aBufID becomes the only visible row.
                If gDoNotOverlay = True Then
                    'turn off other yes's
                    If i <> aBufID And gMainForm.dgScanBuffers(i, 2).ToString = "Yes" Then
                        gMainForm.dgScanBuffers(i, 2) = "No"
                    End If
                Else
                    If gMainForm.dgScanBuffers(i, 2).ToString = "Yes" Then
                        numOn += 1
                        ' This keeps the first, lowest-indexed "Yes" row other than aBufID,
                        ' so that is the row switched off when a ninth is found.
                        If lastYesIndx = -1 And i <> aBufID Then
                            lastYesIndx = i
                        End If
                        'is more than 8, turn last off
                        If numOn > 8 Then
                            gMainForm.dgScanBuffers(lastYesIndx, 2) = "No"
                            Exit For
                        End If
                    End If
                End If
            Next i
            gMainForm.pbScanChart.Refresh()
            gMainForm.tcMain.SelectedIndex = eTabs.eGraph1
        End If

    End Sub

    ''' <summary>
    ''' Plays the beep if enabled, then runs DoAutoIntegrationTime. On success it reports gIntegTime
    ''' divided by 10 as milliseconds, so 250 shows as 25ms. A failed run shows no message here.
    ''' </summary>
    Private Sub miExecuteITime_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles miExecuteITime.Click
        Dim bSuccess As Boolean = False
        If gBeepOn Then
            gSoundPlayer.Play()
        End If
        bSuccess = DoAutoIntegrationTime()
        If bSuccess = True Then
            Dim msg As String = "New integration time of " & gIntegTime / 10 & "ms will be used for next scan."
            Dim iconstyle As Integer = MsgBoxStyle.Information
            Dim title As String = "UniSpec"
            MsgBox(msg, iconstyle, title)
        End If

    End Sub

    ''' <summary>
    ''' Asks for a file prefix and a starting index, then saves each buffer that has data but no
    ''' file name, numbering the files from gAutoSaveIndex upward. Cancel leaves every global
    ''' unchanged.
    ''' </summary>
    Private Sub miFileSaveAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles miFileSaveAll.Click
        Dim myArrayList As ArrayList
        Dim i As Integer
        Dim bres As Boolean = True
        Dim sc As ScansData.ScanObject
        Dim saveAllForm As New SaveAllBufsDlg()
        myArrayList = gScanData.GetScansAL
        saveAllForm.tbxFilePrefix.Text = gAutoSaveNamePrefix
        saveAllForm.udFileIndex.Value = gAutoSaveIndex
        Dim result As DialogResult = saveAllForm.ShowDialog()
        If result = DialogResult.OK Then
            gAutoSaveNamePrefix = saveAllForm.tbxFilePrefix.Text
            ' The prefix is trimmed, so leading and trailing spaces typed in the dialog never
            ' reach the file names.
            gAutoSaveNamePrefix = gAutoSaveNamePrefix.Trim
            gAutoSaveIndex = saveAllForm.udFileIndex.Value
            If gAutoScanningOn Then AutoScanOff()
            gnSPCNum = 0
            For i = 0 To myArrayList.Count - 1
                sc = CType(myArrayList(i), ScansData.ScanObject)
                ' Only rows with a date and an empty name column are written; rows that already
                ' have a file are skipped.
                If dgScanBuffers(i, 3).ToString() <> "" And dgScanBuffers(i, 4).ToString() = "" Then
                    'have unsaved buf, save it
                    bres = FILEUTIL.SaveBufToFile(i, sc, True)
                    ' On success the scan takes gAutoSaveFilePath as its file name and the grid
                    ' shows gstrNameOnly, both as they stand after SaveBufToFile. The index then
                    ' advances so the next file gets the next number, and gRefreshIndices marks
                    ' the kinetics table for rebuilding.
                    If bres Then
                        sc.mypFileName = gAutoSaveFilePath
                        myArrayList(i) = sc
                        gMainForm.dgScanBuffers(i, 4) = gstrNameOnly
                        gAutoSaveIndex += 1
                        gRefreshIndices = True
                    Else
                        gMainForm.dgScanBuffers(i, 4) = ""
                        'msg that some error occured
                        Dim msg As String = "Error saving file for buffer ID=" & CType(i, String) + " May be out of disk space. Try moving files to another memory card or PC before attempting to save again."
                        Dim iconstyle As Integer = MsgBoxStyle.Critical
                        Dim title As String = "UniSpec"
                        MsgBox(msg, iconstyle, title)
                        ' The first failure ends the loop, so later unsaved rows are left
                        ' untouched, and bres being False suppresses the completion message.
                        Exit For
                    End If
                End If
            Next i
            If gBeepOn Then
                gSoundPlayer.Play()
            End If
            If bres Then
                MsgBox("Save operation completed.", MsgBoxStyle.Information, "UniSpec")
            End If
        Else
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' One handler serves the add, subtract, multiply, divide and transform items; it shows
    ''' BiFileMathDlg.
    ''' </summary>
    Private Sub miProcessAdd_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles miProcessAdd.Click, miProcessSubtract.Click, miProcessMulti.Click, miProcessDivide.Click, miProcessTransform.Click
        Dim bfileform1 As New BiFileMathDlg()
        Dim result As DialogResult = bfileform1.ShowDialog()
        If result = DialogResult.OK Then
            'begin processing specified buffers
        End If
    End Sub

    ''' <summary>
    ''' Computes the derivative of the buffer at the grid's current row and shows it in GraphDlg.
    ''' The scan goes into slot 1 and is interpolated when gBinInterpolate is set. When
    ''' gCurrentRcfID is not -1, that scan goes into slot 20 and ApplyRCF runs. The result is placed
    ''' in slot 0.
    ''' </summary>
    Private Sub miProcessDerivative_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles miProcessDerivative.Click
        Dim sc1 As ScansData.ScanObject
        Dim acqFrm As GraphDlg
        Dim i As Short
        Dim derivVal As Single
        Dim offset, maxOffset As Short
        ' The view options are saved here because they are cleared for the graph and put back
        ' after the dialog closes.
        Dim tmpAoption As Short = gViewAbsorbanceOn
        Dim tmpRoption As Short = gViewReflectanceOn
        Dim tmpCH1 As Boolean = gViewCh1
        Dim strToPrint As String
        Dim strMsg As String
        Dim myArrayList As ArrayList = gScanData.GetScansAL

        Try
            If dgScanBuffers(dgScanBuffers.CurrentRowIndex, 3).ToString() = "" Then
                MsgBox("No data in current buffer.", MsgBoxStyle.Information, "UniSpec")
                Exit Sub
            End If
            sc1 = CType(myArrayList(dgScanBuffers.CurrentRowIndex), ScansData.ScanObject)

            gnSPCNum = 1
            sc1.CopyToSpectraArrays(gnSPCNum, True)
            ' An interpolation failure is only logged, and the derivative then proceeds on the
            ' uninterpolated data.
            If gBinInterpolate Then
                'moving this here since didn't do enough here was done in data set up
                Try
                    'interpolate spectra if needed
                    BinInterpolate(gnSPCNum)
                Catch ex As Exception
                    DebugLogWriteLine("miProcessDeriv: interpolation ex=" & ex.Message, ETrace.eBreif)
                End Try
            End If
            If gCurrentRcfID <> -1 Then
                'rcf is in buf start scan, copy to rcf and apply rcf
                sc1 = CType(myArrayList(gCurrentRcfID), ScansData.ScanObject)
                sc1.CopyToSpectraArrays(20, True)
                ApplyRCF()
            End If

            ' The derivative covers points 1 to NumPoints-2; the two end points are filled from
            ' their neighbours afterwards.
            offset = 1
            maxOffset = Spectra(gnSPCNum).NumPoints - 2

            ' With reflectance on and gDerivnumber 0, slot 1 is recomputed against slot 10.
            ' Without absorbance it becomes slot 1 over slot 10; with absorbance it becomes log10
            ' of slot 10 over slot 1, so 200 and 20 give log10(10) = 1.
            If gViewReflectanceOn And gDerivnumber = 0 Then
                'need to recalc refl since rescaled to %
                If gViewAbsorbanceOn = 0 Then
                    For i = 0 To Spectra(gnSPCNum).NumPoints - 1
                        ' A zero in slot 10 stores 1 instead of dividing by zero.
                        If DataArray(10, i) Then
                            DataArray(gnSPCNum, i) = DataArray(gnSPCNum, i) / DataArray(10, i)
                        Else
                            DataArray(gnSPCnum, i) = 1
                        End If
                    Next i
                Else
                    'calc ch b abs
                    For i = 0 To Spectra(gnSPCNum).NumPoints - 1
                        ' A zero in slot 1, or a ratio that is not positive, stores 0, so Log10
                        ' only ever gets a positive value.
                        If DataArray(gnSPCNum, i) Then
                            DataArray(gnSPCNum, i) = DataArray(10, i) / DataArray(gnSPCNum, i)
                            If DataArray(gnSPCNum, i) > 0 Then
                                ' The base-10 log is stored.
                                DataArray(gnSPCNum, i) = CSng(Math.Log10(DataArray(gnSPCNum, i)))
                            Else
                                DataArray(gnSPCNum, i) = 0
                            End If
                        Else
                            DataArray(gnSPCNum, i) = 0
                        End If
                    Next i
                End If
            End If
            derivVal = CalcDerivative(gnSPCNum, offset, maxOffset)
            ' The ends copy their neighbours: with 512 points, index 0 takes index 1 and index 511
            ' takes index 510.
            gDerivArray(0) = gDerivArray(1)
            gDerivArray(Spectra(gnSPCNum).NumPoints - 1) = gDerivArray(Spectra(gnSPCNum).NumPoints - 2)

            'update derivative values
            For i = 0 To Spectra(gnSPCNum).NumPoints - 1
                DataArray(0, i) = gDerivArray(i)
                WaveArray(0, i) = WaveArray(gnSPCNum, i)
            Next i
            Spectra(0).NumPoints = Spectra(gnSPCNum).NumPoints
            Spectra(0).MinX = Spectra(gnSPCNum).MinX
            Spectra(0).MaxX = Spectra(gnSPCNum).MaxX

            'graph it
            NumOverlays = 0
            ' Slot 0 now holds the derivative, and these settings point the graph at that slot
            ' alone, with plain wavelength on the x axis.
            gnSPCNum = 0
            gStartSPCNum = 0
            gnMainViewSpectraNumber = 0
            gMarkerToView = 0
            gstrMainViewXLabel = "Wavelength (nm)"
            processing = -1
            gViewReflectanceOn = 0
            gViewAbsorbanceOn = 0
            gViewCh1 = False
            gMathOp = 6

            If gBeepOn Then
                gSoundPlayer.Play()
            End If
            NumOverlays = 1

            acqFrm = New GraphDlg()
            ' The title suffix comes from the saved options, and absorbance wins over reflectance.
            If tmpAoption Then
                strToPrint = "  Absorbance Data"
            ElseIf tmpRoption Then
                strToPrint = "  Reflectance Data"
            Else
                strToPrint = "  Ch B Data"
            End If

            acqFrm.Text = ("Derivative of Buffer ID: " & dgScanBuffers.CurrentRowIndex)
            acqFrm.Text = acqFrm.Text + strToPrint
            acqFrm.ShowDialog()

            ' processing and the view options return to their saved states once the graph dialog
            ' closes.
            processing = 0
            pbScanChart.Invalidate()
            gViewReflectanceOn = tmpRoption
            gViewAbsorbanceOn = tmpAoption
            gViewCh1 = tmpCH1
            Cursor.Current = Cursors.Default
        Catch ex As Exception
            ' Any exception inside the Try, including one from the interpolation-free steps or the
            ' dialog, is logged and shown to the user.
            strMsg = String.Format("{0} Error doing derivative of Scan. Please retry.", ex.Message)
            DebugLogWriteLine(strMsg, ETrace.eBreif)
            MsgBox(strMsg, MsgBoxStyle.Exclamation, "UniSpec")
        End Try

    End Sub

    ''' <summary>
    ''' After OK, the table is rebuilt at once when the selected tab is eKin or any later tab; on an
    ''' earlier tab, gRefreshIndices defers the rebuild.
    ''' </summary>
    Private Sub miIndices_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles miIndices.Click
        Dim gIndicesSetup As New IndexSetup()

        If gIndicesSetup.ShowDialog = DialogResult.OK Then
            If tcMain.SelectedIndex >= eTabs.eKin Then
                'need to build the table and graph it
                BuildKineticsTable()
                pbKineticsChart.Refresh()
            Else
                'flag for next entry
                gRefreshIndices = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Unlike the menu item, only the eKin tab itself triggers an immediate rebuild, and the chart
    ''' is not refreshed here.
    ''' </summary>
    Private Sub btnIndexSetup_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnIndexSetup.Click
        Dim gIndicesSetup As New IndexSetup()
        If gIndicesSetup.ShowDialog = DialogResult.OK Then
            If tcMain.SelectedIndex = eTabs.eKin Then
                'need to build the table and graph it
                BuildKineticsTable()
            Else
                'flag for next entry
                gRefreshIndices = True
            End If
        End If
        btnIndexSetup.Focus()

    End Sub

    'build a table of indicies
    Private Sub BuildKineticsTable()
        Dim myArryLstData As ArrayList = gScanData.GetScansAL
        Dim iRow As Integer
        Dim scRCF, sc As ScansData.ScanObject
        Dim msgfrm1 As MsgBanner

        ' The flag is cleared first, because this call brings the table up to date.
        gRefreshIndices = False
        'if rcf is in buf, pres val, get start scan, de interp, apply rcf
        If gCurrentRcfID <> -1 Then
            scRCF = CType(myArryLstData(gCurrentRcfID), ScansData.ScanObject)
        End If
        gKineticsData.myDTbl.Clear()
        ' Each array is reallocated without Preserve, with upper bound gCurrentScanBufferID, so
        ' index iRow matches the grid row and index 0 stays zero.
        ReDim gRatioArray(gCurrentScanBufferID)
        ReDim gNormDifArray(gCurrentScanBufferID)
        ReDim gExperArray(gCurrentScanBufferID)
        ReDim gDerivKinArray(gCurrentScanBufferID)
        ReDim gIntegralArray(gCurrentScanBufferID)
        ReDim gAverageArray(gCurrentScanBufferID)
        ReDim gScanMaxYArray(gCurrentScanBufferID)
        ReDim gScanMinYArray(gCurrentScanBufferID)

        Cursor.Current = Cursors.WaitCursor
        msgfrm1 = New MsgBanner
        msgfrm1.lblMsgBanner1.Text = "Calculating indices. This may take some time..."
        'digits don't show up so remove the test, not important
        msgfrm1.lblMsgBanner2.Text = ""
        msgfrm1.lblMsgBanner3.Text = ""
        ' The progress bar runs up to the last row number processed.
        msgfrm1.pbrMsgBanner.Maximum = gCurrentScanBufferID
        msgfrm1.Show()
        msgfrm1.Refresh()
        ' The short pause lets the banner paint before the loop takes the thread.
        Thread.Sleep(100)

        ' Row 0 is skipped. Each row with data is loaded into slot 0 and its results are read from
        ' gIndexVal.
        For iRow = 1 To gCurrentScanBufferID 'loop thru each row in buf list doing indexing
            gnSPCNum = 0
            sc = CType(myArryLstData(iRow), ScansData.ScanObject)
            If sc.mypDate <> "" Then
                'have data in buf 
                If gCurrentRcfID <> -1 Then
                    'copy rcf to spc #20
                    scRCF = CType(myArryLstData(gCurrentRcfID), ScansData.ScanObject)
                    ' The scan at gCurrentRcfID is copied into slot 20 again for every row, so
                    ' ApplyRCF always sees it in that slot.
                    scRCF.CopyToSpectraArrays(20, True)
                End If
                'copy scan to spectra array
                sc.CopyToSpectraArrays(gnSPCNum, True)
                If gBinInterpolate Then
                    'moving this here since didn't do enough here was done in data set up
                    Try
                        'interpolate spectra if needed
                        BinInterpolate(gnSPCNum)
                    Catch ex As Exception
                        DebugLogWriteLine("BuildKineticsTable: interpolation ex=" & ex.Message, ETrace.eBreif)
                    End Try
                End If
                If gCurrentRcfID <> -1 Then
                    'apply rcf
                    ApplyRCF()
                End If
                ' CalculateIndexValues leaves this row's results in gIndexVal, and they are then
                ' copied into the arrays and the table.
                CalculateIndexValues(iRow)
            Else
                'no data one row
                gIndexVal.RatioResult = 0
                gIndexVal.NDResult = 0
                gIndexVal.ExperResult = 0
                gIndexVal.DerivResult = 0
                gIndexVal.IntegralResult = 0
                gIndexVal.AverageResult = 0
                gIndexVal.Diagnostics = 0
                gIndexVal.MinY = 0
                gIndexVal.MaxY = 0
            End If
            gRatioArray(iRow) = gIndexVal.RatioResult
            gNormDifArray(iRow) = gIndexVal.NDResult
            gExperArray(iRow) = gIndexVal.ExperResult
            gDerivKinArray(iRow) = gIndexVal.DerivResult
            gIntegralArray(iRow) = gIndexVal.IntegralResult
            gAverageArray(iRow) = gIndexVal.AverageResult
            gScanMaxYArray(iRow) = gIndexVal.MaxY
            gScanMinYArray(iRow) = gIndexVal.MinY

            'build table of values
            gKineticsData.myDTbl.Rows.Add(New Object() {sc.mypIdent, sc.mypDate, dgScanBuffers(iRow, 4).ToString(), gIndexVal.RatioResult.ToString(), gIndexVal.NDResult.ToString, gIndexVal.ExperResult.ToString, gIndexVal.DerivResult.ToString, gIndexVal.IntegralResult.ToString, gIndexVal.AverageResult.ToString, gIndexVal.MaxY.ToString, gIndexVal.MinY.ToString})
            'update banner every 20 scans
            If iRow Mod 20 = 0 Then
                msgfrm1.lblMsgBanner2.Text = "Computing indices for buffer " + CType(iRow, String)
                msgfrm1.pbrMsgBanner.Value = iRow
                msgfrm1.Refresh()
                Thread.Sleep(10)
            End If
        Next

        ' Slots 11 to 19 are set up over buffer IDs, with gCurrentScanBufferID+1 points and x
        ' running from 1 to gCurrentScanBufferID. With 40 buffers, each slot gets 41 points and
        ' its first two wave values are 0 and 1.
        For iRow = 11 To 19
            Spectra(iRow).NumPoints = gCurrentScanBufferID + 1
            Spectra(iRow).MinX = 1
            Spectra(iRow).MaxX = gCurrentScanBufferID
            WaveArray(iRow, 0) = 0
            WaveArray(iRow, 1) = 1
        Next
        msgfrm1.Close()
        Cursor.Current = Cursors.Default
    End Sub

    ''' <summary>
    ''' Any indices checkbox change only redraws the chart; the table is not rebuilt.
    ''' </summary>
    Private Sub ckbxIndices_CheckStateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ckbxAverage.CheckStateChanged, ckbxIntegral.CheckStateChanged, ckbxDerivative.CheckStateChanged, ckbxExperimental.CheckStateChanged, ckbxNormDif.CheckStateChanged, ckbxRatio.CheckStateChanged, ckbxMin.CheckStateChanged, ckbxMax.CheckStateChanged
        pbKineticsChart.Refresh()
    End Sub

    ''' <summary>
    ''' CheckedChanged fires on both radio buttons, so only the one that became checked rebuilds,
    ''' and switching between them rebuilds once.
    ''' </summary>
    Private Sub rbChBIndices_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rbChBIndices.CheckedChanged
        If rbChBIndices.Checked Then BuildKineticsTable()
    End Sub

    Private Sub rbReflIndices_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rbReflIndices.CheckedChanged
        If rbReflIndices.Checked Then BuildKineticsTable()
    End Sub

#End Region

End Class
End Namespace
