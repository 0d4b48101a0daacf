#Region "Imports"
Imports System.IO
Imports System.Text

Imports OpenNETCF.IO

#End Region

Namespace UsDcCfv1_6
Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

#Region "Menu Handlers"
    Private Sub btnSaveIndices_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSaveIndices.Click
        Dim i As Integer
        Dim save As ScansData.ScanObject
        Dim myScanAL As ArrayList = gScanData.GetScansAL()
        Dim space As StorageCard.DiskFreeSpace
        Dim sTempFile As String
        Dim result As MsgBoxResult
        Dim savedateTime As DateTime
        Dim lasttime As DateTime   'used to save time of first scan for relative timing
        Dim timetosave As TimeSpan
        Dim mydirectory As String
        Dim bOkToSaveNewDat As Boolean = True
        ' Every index file uses this as its byte requirement, based on the ratio spectrum's MaxX.
        ' For example, MaxX = 99 gives 5940, so each file needs more than 5940 + 5000 = 10940 free
        ' bytes.
        Dim sReq As Integer = CInt(60.0F * Spectra(ScanObject.eIndex.eRatio).MaxX)
        Dim msgBanner As MsgBanner
        Dim strMsg As String

        ' Answering No skips all saving; only the cursor reset and focus at the end run.
        result = MsgBox("Before saving Index files, all scan buffers which contain data and have " & _
                        "not been saved to a file, will be saved using AutoName prefix and sequence number.  " & _
                        "If you do NOT wish this, hit NO and then manually save each scan buffer.  Continue?", _
                        MsgBoxStyle.YesNo, _
                        "UniSpec")
        If (result = MsgBoxResult.Yes) Then

            Cursor.Current = Cursors.WaitCursor
            msgBanner = New MsgBanner ' shows why long delay saving indices
            ' The three banner lines report, in order, autoscan termination, the current buffer
            ' file, and the current index file.
            msgBanner.lblMsgBanner1.Text = ""
            msgBanner.lblMsgBanner2.Text = ""
            msgBanner.lblMsgBanner3.Text = ""
            msgBanner.Show()
            msgBanner.Refresh()
            'first save any data to files not yet saved
            Try
                'make sure theres EOS at end of autoSaveprefix
                gAutoSaveNamePrefix = gAutoSaveNamePrefix.Trim
                'first spectrometer scanning must not be happening
                If gAutoScanningOn Then
                    AutoScanOff()
                    msgBanner.lblMsgBanner1.Text = "AutoScan terminated..."
                    msgBanner.Refresh()
                End If
                gnSPCNum = 0
                ' The loop walks the scan list by position, and the same i indexes rows of
                ' dgScanBuffers, so list order and grid row order must match.
                For i = 0 To myScanAL.Count - 1
                    save = myScanAL(i)
                    ' Column 3 holds the scan timestamp text and column 4 the saved file name. A
                    ' row with a timestamp but an empty name is unsaved data. Both tests are
                    ' evaluated because And does not short-circuit.
                    If (((dgScanBuffers(i, 3)).ToString <> "") And _
                        ((dgScanBuffers(i, 4)).ToString = "")) Then
                        bOkToSaveNewDat = SaveBufToFile(i, save, True)
                        msgBanner.lblMsgBanner2.Text = "Saving " & _
                                            gAutoSaveFilePath & _
                                            " ..."
                        msgBanner.Refresh()
                        If bOkToSaveNewDat Then
                            save.mypFileName = gAutoSaveFilePath
                            ' Stores the object with its new file name back into the list at the
                            ' same position.
                            myScanAL(i) = save
                            gMainForm.dgScanBuffers(i, 4) = gstrNameOnly
                            ' Advances the sequence number so the next auto-named buffer gets a
                            ' new name. gRefreshIndices later triggers the kinetics table rebuild.
                            gAutoSaveIndex += 1
                            gRefreshIndices = True
                        Else ' if not saved must warn
                            gMainForm.dgScanBuffers(i, 4) = ""
                            ' One failed buffer stops the whole operation. The throw below is
                            ' caught at the end of this loop, which closes the banner, logs the
                            ' failing i, and returns before any index file is touched.
                            MsgBox("Error saving file for buffer ID=" & _
                                                i & _
                                                " May be out of disk space. Try moving files " & _
                                                "to another memory card or PC before attempting " & _
                                                "to save again.", _
                                                MsgBoxStyle.Critical, _
                                                "UniSpec")
                            ' don't want want to spew a pile of dat file, so quit
                            Throw New Exception("SaveAutoScan failed")
                        End If
                    End If
                Next i
            Catch ex As Exception
                msgBanner.Close()
                DebugLogWriteLine("btnSaveIndices: error=" & ex.ToString & _
                                   " for BufID=" & i, _
                                   ETrace.eBreif)
                Cursor.Current = Cursors.Default
                Return
            End Try


            'spectra are saved as .dat files in the default directory
            Try
                ' Free space is measured on gstrDefaultDataPath, where the index files
                ' themselves go.
                mydirectory = gstrDefaultDataPath

                ' The ratio file is written only when both numerator and denominator bands are
                ' nonzero.
                If Not (gIndexVal.RatioNumerator = 0) And Not (gIndexVal.RatioDenominator = 0) Then
                    msgBanner.lblMsgBanner3.Text = "Saving index file Ratio.dat ..."
                    msgBanner.Refresh()
                    ' Free space is queried again before each index file, so space used by earlier
                    ' files in this run is counted.
                    space = StorageCard.GetDiskFreeSpace(mydirectory)
                    If (space.FreeBytesAvailable - sReq) > 5000 Then
                        ' True opens in append mode, so repeated saves add lines to an existing
                        ' Ratio.dat. Code page 1252 fixes the byte encoding.
                        gswRatio = New StreamWriter(gstrDefaultDataPath & "\Ratio.dat", True, Encoding.GetEncoding(1252))

                        ' DateTime(0) marks that no timed row has been seen yet. The first row
                        ' with a timestamp copies its own time here, so its delta is 0.
                        lasttime = New DateTime(0) 'just zero it for first pass thru
                        ' CInt rounds MinX and MaxX to whole row numbers. The same i indexes the
                        ' grid row and gRatioArray, so both must cover MinX..MaxX.
                        For i = CInt(Spectra(ScanObject.eIndex.eRatio).MinX) To CInt(Spectra(ScanObject.eIndex.eRatio).MaxX)
                            ' Rows with no timestamp are skipped and leave the previous baseline
                            ' unchanged, so the next delta spans the gap.
                            If (dgScanBuffers(i, 3)).ToString <> "" Then
                                If DateTime.Equals(lasttime, New DateTime(0)) Then 'first "real" scan
                                    lasttime = Date.Parse(dgScanBuffers(i, 3).ToString)
                                End If
                                sTempFile = (dgScanBuffers(i, 4)).ToString & " "
                                strMsg = (dgScanBuffers(i, 3)).ToString & " "
                                savedateTime = Date.Parse(dgScanBuffers(i, 3).ToString)
                                ' Each line reads "name timestamp seconds Secs value". For
                                ' example, rows timed 10:00:00 and 10:00:30 give 0 and 30 seconds.
                                timetosave = savedateTime.Subtract(lasttime)
                                lasttime = savedateTime
                                ' Format4Places is applied to the index value from gRatioArray(i).
                                gswRatio.WriteLine(sTempFile & _
                                           strMsg & _
                                           timetosave.TotalSeconds & " Secs " & _
                                           Format4Places(gRatioArray(i)))
                            End If
                        Next i
                        gswRatio.Close()
                        ' Clearing the field marks the stream as closed, so the Finally block
                        ' closes only streams left open by an exception mid-write.
                        gswRatio = Nothing
                    Else
                        ' This exception goes to the outer Catch below. Index files already
                        ' written in this run stay appended, and the remaining ones are skipped.
                        Throw New Exception("No room for " & gstrDefaultDataPath & "\Ratio.dat Please make room or select different directory.")
                    End If
                End If

                ' Normalized difference spectra
                If Not (gIndexVal.NormDiffX = 0) And Not (gIndexVal.NormDiffY = 0) Then
                    ' Written only when both normalized-difference bands are nonzero, in the same
                    ' line layout as Ratio.dat.
                    msgBanner.lblMsgBanner3.Text = "Saving index file NormDiff.dat ..."
                    msgBanner.Refresh()
                    space = StorageCard.GetDiskFreeSpace(mydirectory)
                    ' The threshold still uses sReq from the ratio range, even though this loop
                    ' walks the normalized-difference range.
                    If (space.FreeBytesAvailable - sReq) > 5000 Then
                        gswNormDif = New StreamWriter(gstrDefaultDataPath & "\NormDiff.dat", True, Encoding.GetEncoding(1252))


                        lasttime = New DateTime(0) 'just zero it for first pass thru
                        ' Values come from gNormDifArray over the eNormDiff spectrum's MinX..MaxX.
                        For i = CInt(Spectra(ScanObject.eIndex.eNormDiff).MinX) To CInt(Spectra(ScanObject.eIndex.eNormDiff).MaxX)
                            If (dgScanBuffers(i, 3)).ToString <> "" Then
                                If DateTime.Equals(lasttime, New DateTime(0)) Then 'first "real" scan
                                    lasttime = Date.Parse(dgScanBuffers(i, 3).ToString)
                                End If
                                sTempFile = (dgScanBuffers(i, 4)).ToString & " "
                                strMsg = (dgScanBuffers(i, 3)).ToString & " "
                                savedateTime = Date.Parse(dgScanBuffers(i, 3).ToString)
                                timetosave = savedateTime.Subtract(lasttime)
                                lasttime = savedateTime
                                gswNormDif.WriteLine(sTempFile & _
                                           strMsg & _
                                           timetosave.TotalSeconds & " Secs " & _
                                           Format4Places(gNormDifArray(i)))
                            End If
                        Next i
                        gswNormDif.Close()
                        gswNormDif = Nothing
                    Else
                        Throw New Exception("Not enough room for " & gstrDefaultDataPath & "\NormDiff.dat Please make room or select different directory.")
                    End If
                End If


                'Experimental  functions:
                If Not (gIndexVal.Band1 = 0) _
                            And Not (gIndexVal.Band2 = 0) _
                            And Not (gIndexVal.Band3 = 0) _
                            And Not (gIndexVal.Band4 = 0) Then
                    ' All four experimental bands must be nonzero; if any one is zero,
                    ' Experimental.dat is not written.
                    msgBanner.lblMsgBanner3.Text = "Saving index file Experimental.dat ..."
                    msgBanner.Refresh()
                    space = StorageCard.GetDiskFreeSpace(mydirectory)
                    If (space.FreeBytesAvailable - sReq) > 5000 Then
                        gswExper = New StreamWriter(gstrDefaultDataPath & "\Experimental.dat", True, Encoding.GetEncoding(1252))

                        lasttime = New DateTime(0) 'just zero it for first pass thru
                        ' Uses the eExperimental range and gExperArray values, with the same delta
                        ' timing as the ratio file.
                        For i = CInt(Spectra(ScanObject.eIndex.eExperimental).MinX) To CInt(Spectra(ScanObject.eIndex.eExperimental).MaxX)
                            If (dgScanBuffers(i, 3)).ToString <> "" Then
                                If DateTime.Equals(lasttime, New DateTime(0)) Then 'first "real" scan
                                    lasttime = Date.Parse(dgScanBuffers(i, 3).ToString)
                                End If
                                sTempFile = (dgScanBuffers(i, 4)).ToString & " "
                                strMsg = (dgScanBuffers(i, 3)).ToString & " "
                                savedateTime = Date.Parse(dgScanBuffers(i, 3).ToString)
                                timetosave = savedateTime.Subtract(lasttime)
                                lasttime = savedateTime
                                gswExper.WriteLine(sTempFile & _
                                           strMsg & _
                                           timetosave.TotalSeconds & " Secs " & _
                                           Format4Places(gExperArray(i)))
                            End If
                        Next i
                        gswExper.Close()
                        gswExper = Nothing
                    Else
                        Throw New Exception("Not enough room for " & gstrDefaultDataPath & "\Experimental.dat Please make room or select different directory.")
                    End If
                End If
                'First Derivative
                If Not (gIndexVal.Derivative = 0) Then
                    ' Written when the derivative setting is nonzero. Values come from
                    ' gDerivKinArray over the eDerivativeKin range.
                    msgBanner.lblMsgBanner3.Text = "Saving index file Derivative.dat ..."
                    msgBanner.Refresh()
                    space = StorageCard.GetDiskFreeSpace(mydirectory)
                    If (space.FreeBytesAvailable - sReq) > 5000 Then
                        gswDeriv = New StreamWriter(gstrDefaultDataPath & "\Derivative.dat", True, Encoding.GetEncoding(1252))

                        lasttime = New DateTime(0) 'just zero it for first pass thru
                        For i = CInt(Spectra(ScanObject.eIndex.eDerivativeKin).MinX) To CInt(Spectra(ScanObject.eIndex.eDerivativeKin).MaxX)
                            If (dgScanBuffers(i, 3)).ToString <> "" Then
                                If DateTime.Equals(lasttime, New DateTime(0)) Then 'first "real" scan
                                    lasttime = Date.Parse(dgScanBuffers(i, 3).ToString)
                                End If
                                sTempFile = (dgScanBuffers(i, 4)).ToString & " "
                                strMsg = (dgScanBuffers(i, 3)).ToString & " "
                                savedateTime = Date.Parse(dgScanBuffers(i, 3).ToString)
                                timetosave = savedateTime.Subtract(lasttime)
                                lasttime = savedateTime
                                gswDeriv.WriteLine(sTempFile & _
                                           strMsg & _
                                           timetosave.TotalSeconds & " Secs " & _
                                           Format4Places(gDerivKinArray(i)))
                            End If
                        Next i
                        gswDeriv.Close()
                        gswDeriv = Nothing
                    Else
                        Throw New Exception("Not enough room for " & gstrDefaultDataPath & "\Derivative.dat Please make room or select different directory.")
                    End If
                End If
                'Integral
                If Not (gIndexVal.Integral = 0) Then
                    ' Written when the integral setting is nonzero. Values come from
                    ' gIntegralArray over the eIntegralKin range.
                    msgBanner.lblMsgBanner3.Text = "Saving index file Integral.dat ..."
                    msgBanner.Refresh()
                    space = StorageCard.GetDiskFreeSpace(mydirectory)
                    If (space.FreeBytesAvailable - sReq) > 5000 Then
                        gswInteg = New StreamWriter(gstrDefaultDataPath & "\Integral.dat", True, Encoding.GetEncoding(1252))

                        lasttime = New DateTime(0) 'just zero it for first pass thru
                        For i = CInt(Spectra(ScanObject.eIndex.eIntegralKin).MinX) To CInt(Spectra(ScanObject.eIndex.eIntegralKin).MaxX)
                            If (dgScanBuffers(i, 3)).ToString <> "" Then
                                If DateTime.Equals(lasttime, New DateTime(0)) Then 'first "real" scan
                                    lasttime = Date.Parse(dgScanBuffers(i, 3).ToString)
                                End If
                                sTempFile = (dgScanBuffers(i, 4)).ToString & " "
                                strMsg = (dgScanBuffers(i, 3)).ToString & " "
                                savedateTime = Date.Parse(dgScanBuffers(i, 3).ToString)
                                timetosave = savedateTime.Subtract(lasttime)
                                lasttime = savedateTime
                                gswInteg.WriteLine(sTempFile & _
                                           strMsg & _
                                           timetosave.TotalSeconds & " Secs " & _
                                           Format4Places(gIntegralArray(i)))
                            End If
                        Next i
                        gswInteg.Close()
                        gswInteg = Nothing
                    Else
                        Throw New Exception("Not enough room for " & gstrDefaultDataPath & "\Integral.dat Please make room or select different directory.")
                    End If
                End If
                ' Average
                If Not (gIndexVal.Average = 0) Then
                    ' Written when the average setting is nonzero. Values come from gAverageArray
                    ' over the eAverage range.
                    msgBanner.lblMsgBanner3.Text = "Saving index file Average.dat ..."
                    msgBanner.Refresh()
                    space = StorageCard.GetDiskFreeSpace(mydirectory)
                    If (space.FreeBytesAvailable - sReq) > 5000 Then
                        gswAve = New StreamWriter(gstrDefaultDataPath & "\Average.dat", True, Encoding.GetEncoding(1252))

                        lasttime = New DateTime(0) 'just zero it for first pass thru
                        For i = CInt(Spectra(ScanObject.eIndex.eAverage).MinX) To CInt(Spectra(ScanObject.eIndex.eAverage).MaxX)
                            If (dgScanBuffers(i, 3)).ToString <> "" Then
                                If DateTime.Equals(lasttime, New DateTime(0)) Then 'first "real" scan
                                    lasttime = Date.Parse(dgScanBuffers(i, 3).ToString)
                                End If
                                sTempFile = (dgScanBuffers(i, 4)).ToString & " "
                                strMsg = (dgScanBuffers(i, 3)).ToString & " "
                                savedateTime = Date.Parse(dgScanBuffers(i, 3).ToString)
                                timetosave = savedateTime.Subtract(lasttime)
                                lasttime = savedateTime
                                gswAve.WriteLine(sTempFile & _
                                           strMsg & _
                                           timetosave.TotalSeconds & " Secs " & _
                                           Format4Places(gAverageArray(i)))
                            End If
                        Next i
                        gswAve.Close()
                        gswAve = Nothing
                    Else
                        Throw New Exception("Not enough room for " & gstrDefaultDataPath & "\Average.dat Please make room or select different directory.")
                    End If
                End If

                ' Reached only when no enabled index file ran out of space, because a space
                ' shortfall throws past this point.
                gSoundPlayer.Play()
                If bOkToSaveNewDat Then
                    MsgBox("All index DAT files saved to " & gstrDefaultDataPath, _
                            MsgBoxStyle.Information, _
                            "UniSpec")
                End If
                'finally sync up graphs to values in appropriate places
                Select Case tcMain.SelectedIndex
                    Case eTabs.eGraph1
                    Case eTabs.eGraph2
                    Case eTabs.eKin
                        If gRefreshIndices Then
                            BuildKineticsTable()
                        End If
                    Case eTabs.eMainTab
                        'Do Nothing
                End Select

            Catch ex As Exception
                ' The full exception text, including the space messages thrown above, is shown to
                ' the user and also written to the debug log.
                MsgBox("Error saving index file. " & ex.ToString,
                    MsgBoxStyle.Critical,
                    "UniSpec")
                DebugLogWriteLine("btnSaveIndices: " & ex.ToString, _
                                   ETrace.eBreif)
            Finally
                ' The Finally block runs after success or a caught error, so the banner closes
                ' either way.
                msgBanner.Close()
                'ensure all stream closed - if this try-catch fails then a stream may be open which could corrup card
                Try
                    ' Each global writer is closed only if it is still set. After a normal pass
                    ' all six are Nothing, so nothing happens here.
                    If Not IsNothing(gswRatio) Then
                        gswRatio.Close()
                    End If
                    If Not IsNothing(gswNormDif) Then
                        gswNormDif.Close()
                    End If
                    If Not IsNothing(gswExper) Then
                        gswExper.Close()
                    End If
                    If Not IsNothing(gswDeriv) Then
                        gswDeriv.Close()
                    End If
                    If Not IsNothing(gswInteg) Then
                        gswInteg.Close()
                    End If
                    If Not IsNothing(gswAve) Then
                        gswAve.Close()
                    End If
                Catch ex As Exception
                    ' A failure while closing is only logged, so the handler still finishes and
                    ' restores the cursor.
                    DebugLogWriteLine("btnSaveIndeices: while closing index streams " & ex.Message, ETrace.eBreif)
                End Try
            End Try
        End If

        ' Runs after a completed save, a failed index save, or a No answer. It does not run after
        ' the early Return from a buffer-save failure.
        Cursor.Current = Cursors.Default
        btnSaveIndices.Focus()
    End Sub

    Private Sub miFileSaveIndices_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles miFileSaveIndices.Click
        ' The menu item runs exactly the same logic as the button, including the confirmation
        ' prompt.
        btnSaveIndices_Click(sender, e)
    End Sub

    Private Sub btnIndexSetup_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles btnIndexSetup.KeyPress
        ' Asc gives the character code, and 13 is Enter. Enter acts like a click; every other key
        ' goes to the numeric-pad shortcut handler.
        Dim n As Integer = Asc(e.KeyChar)

        If n <> 13 Then
            NumPadShortcuts(sender, e)
        Else
            btnIndexSetup_Click(sender, e)
        End If

    End Sub

    Private Sub btnSaveIndices_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles btnSaveIndices.KeyPress
        Dim n As Integer = Asc(e.KeyChar)

        If n <> 13 Then
            NumPadShortcuts(sender, e)
        Else
            ' The key event args are passed as the EventArgs parameter, which the click handler
            ' does not read.
            btnSaveIndices_Click(sender, e)
        End If

    End Sub

    Private Sub miPassThru_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miPassThru.Click
        ' The dialog form is created once on first use and reused afterwards. ShowDialog blocks
        ' until the user closes it.
        If IsNothing(gGpsFrm) Then gGpsFrm = New Gps_PT_Frm
        gGpsFrm.ShowDialog()
    End Sub

#End Region

    Private Sub TimerAltSerial_Tick(sender As Object, e As EventArgs) Handles TimerAltSerial.Tick
        Dim s As String
        ' Each tick rebuilds the text from the current gstrLat, gstrLon and gstrAlt values, so the
        ' status bar shows whatever those globals hold at that moment.
        s = "Lat:" & gstrLat & " Lon:" & gstrLon & " Alt:" & gstrAlt
        sbMain.Text = s
    End Sub
End Class 'MainForm

End Namespace
