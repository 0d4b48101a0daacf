' Runs the processing, file and indices menu commands of the main form by reading and updating the
' scan-buffer grid and the shared global spectrum arrays. Each row of dgScanBuffers lines up with
' the same index in the scans ArrayList from gScanData. Column 2 holds the "Yes"/"No" display
' flag, column 3 marks a buffer holding data, and column 4 holds the saved file name. The
' derivative command and BuildKineticsTable both follow the same path: copy a buffer into a
' Spectra/DataArray slot, optionally bin-interpolate it, and apply the reference buffer copied
' into slot 20 before computing from those shared arrays. The derivative command zeroes several
' global view flags for its graph dialog and restores them once the dialog closes.
#Region "   Imports "

Imports System.Threading
Imports System.Math

#End Region


Namespace UsDcCfv1_5
Partial Public Class MainForm
    Inherits Form

#Region "    Menu Click Events"

#Region "      Process Menu Clicks"

    ''' <summary>
    ''' Fills the averaging dialog's list with one "ID:n, label, description" line per buffer in
    ''' gAverageIDArray, seeds the standard-error checkbox from gDlgShowStdError, and shows the
    ''' dialog; an OK result triggers nothing further in this method.
    ''' </summary>
    Private Sub miProcessAverage_Click(ByVal sender As Object, ByVal e As EventArgs) Handles miProcessAverage.Click

        Dim MultiFileMathDlg As New MultiFileMathDlg
        Dim intK As Integer
        Dim strString As String
        Dim lLabel As String, lDescr As String

        ' A null or empty gAverageIDArray leaves the list empty, but the dialog still opens.
        If Not IsNothing(gAverageIDArray) Then
            If gAverageIDArray.Length > 0 Then
                For intK = 0 To gAverageIDArray.Length - 1

                    lLabel = gMainForm.dgScanBuffers.Item(gAverageIDArray(intK), 3).ToString
                    ' Buffers with an empty label column hold no data and are left out of the
                    ' list.
                    If lLabel = "" Then Continue For
                    lDescr = gMainForm.dgScanBuffers.Item(gAverageIDArray(intK), 4).ToString
                    strString = "ID:" & gAverageIDArray(intK) & ", " & lLabel & ", " & lDescr
                    MultiFileMathDlg.lbxMFiles.Items.Add(strString)
                Next
            End If
        End If

        MultiFileMathDlg.chkbxStdError.Checked = (gDlgShowStdError <> 0)
        If MultiFileMathDlg.ShowDialog() = DialogResult.OK Then
        End If
        Cursor.Current = Cursors.Default

    End Sub

#End Region

#Region "       Execute Menu Clicks"

    ''' <summary>
    ''' Returns the grid row a new scan should go into, or -1 when no row is free. An empty row at
    ''' the clamped position is reused; otherwise the row after gCurrentScanBufferID is offered if
    ''' the list has room. Example: gCurrentScanBufferID=5, aCurrentRow=9, ScansAL.Count=6 gives row
    ''' 5, and if row 5 is labelled then 6 &lt; 6 fails, so the result is -1.
    ''' </summary>
    Public Function GetEmptyBuffer(ByVal aCurrentRow As Integer) As Int32

        Dim ScansAL As ArrayList
        Dim SelBufID As Integer

        ScansAL = gScanData.GetScansAL

        ' A requested row beyond the last used buffer is pulled back to the last used one, or to
        ' row 1 when only buffer 0 exists.
        If aCurrentRow > gCurrentScanBufferID Then
            If gCurrentScanBufferID = 0 Then ' only rcf buffer exists
                aCurrentRow = 1
            Else
                aCurrentRow = gCurrentScanBufferID
            End If
        End If
        Dim strLabel As String
        strLabel = dgScanBuffers.Item(aCurrentRow, 3).ToString
        If strLabel = "" Then
            SelBufID = aCurrentRow
        Else
            If gCurrentScanBufferID + 1 < ScansAL.Count Then
                SelBufID = gCurrentScanBufferID + 1
            Else
                SelBufID = -1
            End If
        End If
        GetEmptyBuffer = SelBufID

    End Function

    ''' <summary>
    ''' Does nothing unless gVisualizeScan is set. With gDoNotOverlay, every other "Yes" row is
    ''' switched to "No" so only aBufID stays shown. Otherwise "Yes" rows are counted in grid order,
    ''' and when a ninth is found the first shown row is turned off and the scan stops. Example:
    ''' nine rows shown leaves eight after the call.
    ''' </summary>
    Public Sub ApplyGraphOptions(ByVal aBufID As Integer)

        Dim ScansAL As ArrayList
        Dim intJ As Integer
        Dim intFirstScan As Integer = -1
        Dim intK As Integer

        ScansAL = gScanData.GetScansAL

        If gVisualizeScan = True Then

            gMainForm.dgScanBuffers.Item(aBufID, 2) = "Yes"

            For intJ = 0 To ScansAL.Count - 1
                If gDoNotOverlay Then
                    If intJ <> aBufID And gMainForm.dgScanBuffers.Item(intJ, 2) = "Yes" Then
                        gMainForm.dgScanBuffers.Item(intJ, 2) = "No"
                    End If
                Else
                    If gMainForm.dgScanBuffers.Item(intJ, 2) = "Yes" Then
                        intK = intK + 1
                        If intFirstScan = -1 Then
                            intFirstScan = intJ
                        End If
                        If intK > 8 Then
                            gMainForm.dgScanBuffers.Item(intFirstScan, 2) = "No"
                            Exit For
                        End If
                    End If
                End If
            Next

            ' Repaints the chart before switching to tab 1, the scan view.
            gMainForm.pbScanChart.Refresh()
            gMainForm.tcMain.SelectedIndex = 1 ' screenViewScan

        End If

    End Sub

    ''' <summary>
    ''' Runs automatic integration-time selection and reports the new time only on success.
    ''' gIntegTime is divided by 10 for display in ms, so a value of 255 is shown as 25.5ms.
    ''' </summary>
    Private Sub miExecuteITime_Click(ByVal sender As Object, ByVal e As EventArgs) Handles miExecuteITime.Click

        Dim blnResult As Boolean = False

        If gBeepOn <> 0 Then gSoundPlayer.Play()
        blnResult = ACQUIRE.DoAutoIntegrationTime
        If blnResult Then
            MsgBox("New integration time of " & gIntegTime / 10.0 & "ms" & " will be used for next scan.", _
            MsgBoxStyle.OkOnly + MsgBoxStyle.Information, "UniSpec")
        End If

    End Sub


#End Region

#Region "      File Menu Clicks"

    ''' <summary>
    ''' Saves every buffer that has data (column 3) but no file name yet (column 4), using the
    ''' prefix and starting index chosen in the dialog. Each success writes the short name into
    ''' column 4, so a later Save All skips that buffer. It also advances gAutoSaveIndex and sets
    ''' gRefreshIndices. The first failure clears that name, shows an error and stops the loop,
    ''' which leaves later buffers unsaved.
    ''' </summary>
    Private Sub miFileSaveAll_Click(ByVal sender As Object, ByVal e As EventArgs) Handles miFileSaveAll.Click

        Dim SaveAllBufs As New SaveAllBufsDlg
        Dim intK As Integer
        Dim ScansAL As ArrayList
        Dim blnSaveOK As Boolean = True

        ScansAL = gScanData.GetScansAL

        SaveAllBufs.tbxFilePrefix.Text = gAutoSaveNamePrefix
        SaveAllBufs.udFileIndex.Value = gAutoSaveIndex
        If SaveAllBufs.ShowDialog = DialogResult.OK Then
            gAutoSaveNamePrefix = SaveAllBufs.tbxFilePrefix.Text
            gAutoSaveNamePrefix = gAutoSaveNamePrefix.Trim
            gAutoSaveIndex = SaveAllBufs.udFileIndex.Value
            ' Auto-scanning is switched off before any buffer is written.
            If gAutoScanningOn Then ACQUIRE.AutoScanOff()
            gnSPCNum = 0
            Dim lScanObject As ScansData.ScanObject
            For intK = 0 To ScansAL.Count - 1
                lScanObject = CType(ScansAL.Item(intK), ScansData.ScanObject)

                If dgScanBuffers.Item(intK, 3).ToString <> "" And dgScanBuffers.Item(intK, 4).ToString = "" Then
                    ' buffer has data and hasn't been saved yet.
                    blnSaveOK = FILEUTIL.SaveBufToFile(intK, lScanObject, True)
                    If blnSaveOK = True Then
                        ' The path and short name come from globals read straight after the save
                        ' call, so they must refer to the file just written for this buffer.
                        lScanObject.mypFileName = gAutoSaveFilePath
                        ScansAL.Item(intK) = lScanObject
                        gMainForm.dgScanBuffers.Item(intK, 4) = gstrNameOnly
                        gAutoSaveIndex = gAutoSaveIndex + 1
                        gRefreshIndices = True
                    Else
                        gMainForm.dgScanBuffers.Item(intK, 4) = ""
                        MsgBox("Error saving file for buffer ID=" & intK & " May be out of disk space. Try moving files to another memory card or PC before attempting to save again.", _
                        16, "UniSpec")
                        Exit For
                    End If
                End If
            Next

            ' The beep plays even after a failure; the completion message appears only if no save
            ' failed.
            If gBeepOn <> 0 Then gSoundPlayer.Play()
            If blnSaveOK = True Then MsgBox("Save operation completed.", MsgBoxStyle.Information, "UniSpec")

        End If

    End Sub

#End Region

#Region "       CurrentScan Menu Clicks"

    ''' <summary>
    ''' All five arithmetic menu items share this handler and open the same dialog; nothing here
    ''' distinguishes which item was clicked.
    ''' </summary>
    Private Sub miProcessAdd_Click(ByVal sender As Object, ByVal e As EventArgs) Handles miProcessAdd.Click, miProcessSubtract.Click, miProcessMulti.Click, miProcessDivide.Click, miProcessTransform.Click
        Dim BiFileMathDlg As New BiFileMathDlg

        If BiFileMathDlg.ShowDialog = DialogResult.OK Then
        End If

    End Sub

    ''' <summary>
    ''' Computes the derivative of the buffer in the current grid row. The buffer goes into slot 1
    ''' and is optionally interpolated and reference-corrected, then optionally converted to
    ''' reflectance or absorbance against slot 10. The derivative is placed in slot 0 and shown in a
    ''' modal graph dialog.
    ''' </summary>
    Private Sub miProcessDerivative_Click(ByVal sender As Object, ByVal e As EventArgs) Handles miProcessDerivative.Click

        Dim ScansAL As ArrayList
        Dim GraphDlg As GraphDlg
        Dim strChartLabels As String
        Dim singMaxY As Single
        Dim I As Int16
        Dim intTemp2 As Short
        Dim intTemp As Short
        Dim blnViewingCh1 As Boolean

        ScansAL = gScanData.GetScansAL
        ' The view flags are saved here because they are zeroed for the graph dialog, restored
        ' after it closes and used to pick the chart title.
        intTemp = gViewReflectanceOn
        intTemp2 = gViewAbsorbanceOn
        blnViewingCh1 = gViewCh1

        Try
            ' An empty label column means the buffer has no data, so only a message is shown.
            If dgScanBuffers.Item(dgScanBuffers.CurrentRowIndex, 3).ToString <> "" Then

                'Do Derivative in main processing channel.

                Dim lScanObject As ScansData.ScanObject
                lScanObject = CType(ScansAL.Item(dgScanBuffers.CurrentRowIndex), ScansData.ScanObject)
                gnSPCNum = 1
                lScanObject.CopyToSpectraArrays(gnSPCNum, True)

                ' An interpolation failure is only logged; processing continues with the
                ' uninterpolated spectrum.
                If gBinInterpolate <> 0 Then
                    Try
                        MATHUTIL.BinInterpolate(gnSPCNum)
                    Catch ex As Exception
                        FILEUTIL.DebugLogWriteLine("miProcessDeriv: interpolation ex=" & ex.Message, ETrace.eBreif)
                    End Try
                End If
                ' gCurrentRcfID of -1 means no reference buffer is set; otherwise the reference is
                ' copied into slot 20 before ApplyRCF runs.
                If gCurrentRcfID <> -1 Then
                    Dim RCFScanObject As ScansData.ScanObject
                    RCFScanObject = CType(ScansAL.Item(gCurrentRcfID), ScansData.ScanObject)
                    RCFScanObject.CopyToSpectraArrays(20, True)
                    MATHUTIL.ApplyRCF()
                End If


                ' The derivative is computed only for interior points; both endpoints are then
                ' copied from their neighbours. Example: with 512 points, indices 1..510 are
                ' computed, then entry 0 takes entry 1 and entry 511 takes entry 510.
                Dim intfirst As Short = 1
                Dim intlast As Short = Spectra(gnSPCNum).NumPoints - 2
                ' Conversion happens only with reflectance viewing on and gDerivnumber zero. The
                ' first branch divides by slot 10, using 1 where the divisor is zero. The second
                ' takes log10(slot10/data), using 0 for zero data or a non-positive ratio.
                ' Example: slot10=200 and data=20 give a ratio of 10, so the value becomes 1.
                If (0 <> gViewReflectanceOn And 0 = gDerivnumber) Then
                    If Not gViewAbsorbanceOn Then
                        For intIndex As Int16 = 0 To Spectra(gnSPCNum).NumPoints - 1
                            If DataArray(10, intIndex) <> 0 Then
                                DataArray(gnSPCNum, intIndex) = DataArray(gnSPCNum, intIndex) / DataArray(10, intIndex)
                            Else
                                DataArray(gnSPCNum, intIndex) = 1
                            End If
                        Next intIndex
                    Else
                        For intIndex As Int16 = 0 To Spectra(gnSPCNum).NumPoints - 1
                            If DataArray(gnSPCNum, intIndex) <> 0 Then
                                DataArray(gnSPCNum, intIndex) = DataArray(10, intIndex) / DataArray(gnSPCNum, intIndex)
                                If DataArray(gnSPCNum, intIndex) > 0 Then
                                    DataArray(gnSPCNum, intIndex) = CSng(Log10(DataArray(gnSPCNum, intIndex)))
                                Else
                                    DataArray(gnSPCNum, intIndex) = 0
                                End If
                            Else
                                DataArray(gnSPCNum, intIndex) = 0
                            End If
                        Next intIndex
                    End If
                End If
                singMaxY = MATHUTIL.CalcDerivative(gnSPCNum, intfirst, intlast)
                gDerivArray(0) = gDerivArray(1)
                gDerivArray(Spectra(gnSPCNum).NumPoints - 1) = gDerivArray(Spectra(gnSPCNum).NumPoints - 2)


                ' The derivative and its wavelengths are copied into slot 0, and the view globals
                ' below point the display at that slot.
                For I = 0 To Spectra(gnSPCNum).NumPoints - 1
                    DataArray(0, I) = gDerivArray(I)
                    WaveArray(0, I) = WaveArray(gnSPCNum, I)
                Next
                Spectra(0).NumPoints = Spectra(gnSPCNum).NumPoints
                Spectra(0).MinX = Spectra(gnSPCNum).MinX
                Spectra(0).MaxX = Spectra(gnSPCNum).MaxX
                NumOverlays = 0
                gnSPCNum = 0
                gStartSPCNum = 0
                gnMainViewSpectraNumber = 0
                gMarkerToView = 0
                gstrMainViewXLabel = "Wavelength (nm)"
                processing = -1
                gViewReflectanceOn = 0
                gViewAbsorbanceOn = 0
                gViewCh1 = False
                gMathOp = ACQUIRE.EMathOps.eDerivative
                If gBeepOn <> 0 Then gSoundPlayer.Play()
                NumOverlays = 1

                GraphDlg = New GraphDlg

                ' The saved flags are used because the live ones were zeroed above.
                If 0 <> intTemp2 Then
                    strChartLabels = "  Absorbance Data"
                ElseIf 0 <> intTemp Then
                    strChartLabels = "  Reflectance Data"
                Else
                    strChartLabels = "  Ch B Data"
                End If

                GraphDlg.Text = "Derivative of Buffer ID: " & CStr(dgScanBuffers.CurrentRowIndex)
                GraphDlg.Text += strChartLabels

                GraphDlg.ShowDialog()
                processing = 0 ' turn off previous math, allows scan to use processing array for grpah dlg.
                gViewReflectanceOn = intTemp
                gViewAbsorbanceOn = intTemp2
                gViewCh1 = blnViewingCh1
                Cursor.Current = Cursors.Default

            Else
                MsgBox("No data in current buffer.", MsgBoxStyle.OkOnly + MsgBoxStyle.Information, "UniSpec")
            End If

        Catch ex As Exception
            Dim msgStr As String = String.Format("{0} Error doing derivative of Scan. Please retry.", ex.Message)
            FILEUTIL.DebugLogWriteLine(msgStr, ETrace.eBreif)
            MsgBox(msgStr, MsgBoxStyle.Exclamation, "UniSpec")
        End Try

    End Sub

#End Region

#Region "      Indices Menu Clicks"

    ''' <summary>
    ''' After OK, an index rebuild happens immediately when tab 2 or higher is selected; otherwise
    ''' gRefreshIndices marks it for later.
    ''' </summary>
    Private Sub miIndices_Click(ByVal sender As Object, ByVal e As EventArgs) Handles miIndices.Click

        ' Shows the IndexSetup dialog.

        Dim IndexSetupDlg As New IndexSetup

        If IndexSetupDlg.ShowDialog() = DialogResult.OK Then
            If tcMain.SelectedIndex >= 2 Then
                BuildKineticsTable()
                pbKineticsChart.Refresh()
            Else
                gRefreshIndices = True
            End If
        End If

    End Sub

    Private Sub btnIndexSetup_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnIndexSetup.Click

        ' Shows the IndexSetup dialog.

        Dim IndexSetupDlg As New IndexSetup

        ' Unlike the menu handler, this one rebuilds only for tab 2, does not repaint the kinetics
        ' chart, and returns focus to the button.
        If IndexSetupDlg.ShowDialog() = DialogResult.OK Then
            If tcMain.SelectedIndex = 2 Then
                BuildKineticsTable()
            Else
                gRefreshIndices = True
            End If
        End If
        btnIndexSetup.Focus()

    End Sub

    ''' <summary>
    ''' Recomputes the index values for buffers 1 through gCurrentScanBufferID into the kinetics
    ''' DataTable and the per-buffer result arrays. It clears gRefreshIndices first, so a pending
    ''' refresh request counts as done once this runs.
    ''' </summary>
    Private Sub BuildKineticsTable()

        ' Builds the Kinetics table using the scan data.

        Dim ScansAL As ArrayList

        ScansAL = gScanData.GetScansAL

        gRefreshIndices = False

        Dim RCFScanObject As ScansData.ScanObject

        Dim intI As Integer
        If gCurrentRcfID <> -1 Then
            RCFScanObject = CType(ScansAL.Item(gCurrentRcfID), ScansData.ScanObject)
        End If
        gKineticsData.myDTbl.Clear()

        ' Each array gets upper bound gCurrentScanBufferID so it can be indexed by buffer ID;
        ' element 0 is never written because the loop starts at 1.
        ReDim gRatioArray(gCurrentScanBufferID)
        ReDim gNormDifArray(gCurrentScanBufferID)
        ReDim gExperArray(gCurrentScanBufferID)
        ReDim gDerivKinArray(gCurrentScanBufferID)
        ReDim gIntegralArray(gCurrentScanBufferID)
        ReDim gAverageArray(gCurrentScanBufferID)
        ReDim gScanMaxYArray(gCurrentScanBufferID)
        ReDim gScanMinYArray(gCurrentScanBufferID)

        Cursor.Current = Cursors.WaitCursor

        Dim Banner As New MsgBanner

        Banner.lblMsgBanner1.Text = "Calculating indices. This may take some time..."
        Banner.lblMsgBanner2.Text = ""
        Banner.lblMsgBanner3.Text = ""
        ' The progress bar's range matches the buffer IDs, so its value can be set straight from
        ' intI.
        Banner.pbrMsgBanner.Maximum = gCurrentScanBufferID
        Banner.Show()
        Banner.Refresh()
        Thread.Sleep(100)

        Dim lScanObject As ScansData.ScanObject

        For intI = 1 To gCurrentScanBufferID
            gnSPCNum = 0
            lScanObject = CType(ScansAL.Item(intI), ScansData.ScanObject)

            ' A buffer with an empty date still gets a row with zeroed results, keeping table rows
            ' in step with buffer IDs 1..N.
            If lScanObject.mypDate <> "" Then
                If gCurrentRcfID <> -1 Then
                    ' The reference buffer is copied into slot 20 again before each buffer is
                    ' processed.
                    RCFScanObject.CopyToSpectraArrays(20, True)
                End If
                lScanObject.CopyToSpectraArrays(gnSPCNum, True)

                If gBinInterpolate <> 0 Then
                    Try
                        MATHUTIL.BinInterpolate(gnSPCNum)
                    Catch ex As Exception
                        FILEUTIL.DebugLogWriteLine("BuildKineticsTable: interpolation ex=" & ex.Message, ETrace.eBreif)
                    End Try
                End If

                If gCurrentRcfID <> -1 Then
                    MATHUTIL.ApplyRCF()
                End If

                ' CalculateIndexValues reads the prepared spectrum and leaves its results in
                ' gIndexVal, which the lines below copy into the arrays and the table row.
                GraphUtils.CalculateIndexValues(intI)

            Else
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
            gRatioArray(intI) = gIndexVal.RatioResult
            gNormDifArray(intI) = gIndexVal.NDResult
            gExperArray(intI) = gIndexVal.ExperResult
            gDerivKinArray(intI) = gIndexVal.DerivResult
            gIntegralArray(intI) = gIndexVal.IntegralResult
            gAverageArray(intI) = gIndexVal.AverageResult
            gScanMaxYArray(intI) = gIndexVal.MaxY
            gScanMinYArray(intI) = gIndexVal.MinY
            gKineticsData.myDTbl.Rows.Add(lScanObject.mypIdent, _
                lScanObject.mypDate, _
                dgScanBuffers.Item(intI, 4).ToString, _
                gIndexVal.RatioResult.ToString, _
                gIndexVal.NDResult.ToString, _
                gIndexVal.ExperResult.ToString, _
                gIndexVal.DerivResult.ToString, _
                gIndexVal.IntegralResult.ToString, _
                gIndexVal.AverageResult.ToString, _
                gIndexVal.MaxY.ToString, _
                gIndexVal.MinY.ToString)
            ' The banner is refreshed only every 20 buffers. Example: with 45 buffers it updates
            ' at 20 and 40.
            If (intI Mod 20 = 0) Then
                Banner.lblMsgBanner2.Text = "Computing indices for buffer " & CStr(intI)
                Banner.pbrMsgBanner.Value = intI
                Banner.Refresh()
                Thread.Sleep(10)
            End If
        Next intI

        ' Slots 11 through 19 are sized for one point per buffer ID plus element 0, with X running
        ' from 1 to N. Example: 45 buffers give NumPoints 46, MinX 1 and MaxX 45; only the first
        ' two WaveArray entries are set.
        For intI = 11 To 19
            Spectra(intI).NumPoints = CType(gCurrentScanBufferID + 1, Int16)
            Spectra(intI).MinX = 1
            Spectra(intI).MaxX = gCurrentScanBufferID
            WaveArray(intI, 0) = 0
            WaveArray(intI, 1) = 1

        Next intI

        Banner.Close()
        Cursor.Current = Cursors.Default       'set cursor back to arrow

    End Sub

#End Region

#End Region
    ''' <summary>
    ''' Toggling any of the eight index checkboxes only repaints the kinetics chart.
    ''' </summary>
    Private Sub ckbxIndices_CheckStateChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ckbxAverage.CheckStateChanged, ckbxIntegral.CheckStateChanged, ckbxDerivative.CheckStateChanged, ckbxExperimental.CheckStateChanged, ckbxNormDif.CheckStateChanged, ckbxRatio.CheckStateChanged, ckbxMin.CheckStateChanged, ckbxMax.CheckStateChanged

        pbKineticsChart.Refresh()

    End Sub

    ''' <summary>
    ''' The rebuild runs only for the button that became checked, so switching channels rebuilds
    ''' once rather than also for the button being cleared.
    ''' </summary>
    Private Sub rbChBIndices_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles rbChBIndices.CheckedChanged

        If rbChBIndices.Checked = True Then
            BuildKineticsTable()
        End If

    End Sub

    Private Sub rbReflIndices_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles rbReflIndices.CheckedChanged
        If rbReflIndices.Checked = True Then
            BuildKineticsTable()
        End If
    End Sub

End Class
End Namespace
