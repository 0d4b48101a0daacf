Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.IO
Imports System
Imports System.Drawing
Imports System.Text
Imports System.Windows.Forms
Imports System.Resources
Imports System.Drawing.Imaging
Imports OpenNETCF
Imports Microsoft.Win32
Imports OpenNETCF.Windows.Forms
Imports OpenNETCF.IO
Imports UsDcCfv1_5.ACQUIRE
Imports UsDcCfv1_5.CHART
Imports UsDcCfv1_5.FILEUTIL
Imports UsDcCfv1_5.HWTOOL
Imports UsDcCfv1_5.PRINTER
Imports UsDcCfv1_5.SERIAL

Namespace UsDcCfv1_5
Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

#Region " Merged Components and ArchTiming declarations "
    Private f As Single
#End Region

#Region "Main form menu events "

#Region "Index events "

    ''' <summary>
    ''' Saves every unsaved buffer under an automatic name, then appends each active index series to
    ''' its DAT file with the scan name, the time and the seconds since the previous written scan.
    ''' </summary>
    Private Sub btnSaveIndices_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveIndices.Click  'save index files -1.003 kbd.
        Dim irow As Integer
        Dim BuffArray As ArrayList = gScanData.GetScansAL
        Dim DiskInfo As StorageCard.DiskFreeSpace
        Dim DlgOK As DialogResult
        Dim DateTimeRow As DateTime
        Dim DateTimePrev As DateTime           'used in getting time differences
        Dim TimeDiff As TimeSpan
        Dim StrNum As String
        Dim sDirName As String
        Dim StrName As String
        Dim ScanIDs As Boolean = True
        Dim myMsgBanner As MsgBanner
        Dim myScanObj As ScansData.ScanObject
        Dim myDataBytes As Int32
        ' Free-space estimate for one index file, taken from the Ratio series range only and
        ' reused for all six files. At 60 characters per point, a MaxX of 100 gives 6000 bytes.
        myDataBytes = CInt(60 * Spectra(11).MaxX)          'number data bytes to save per index file, magic number is max characters +CRLF from a single data point


        Dim msg As String = _
            "Before saving Index files, all scan buffers which contain data and have not been saved to a file, will be saved using AutoName prefix and sequence number.  If you do NOT wish this, hit NO and then manually save each scan buffer.  Continue?"
        ' This comparison works because MsgBoxResult.Yes and DialogResult.Yes share the value 6.
        DlgOK = CType(MsgBox(msg, MsgBoxStyle.YesNo, "UniSpec"), DialogResult)
        If DlgOK = DialogResult.Yes Then
            Cursor.Current = Cursors.WaitCursor

            ' == display message for the user
            myMsgBanner = New MsgBanner()
            ' Clears the banner lines so no old text shows while saving.
            myMsgBanner.lblMsgBanner1.Text = ""
            myMsgBanner.lblMsgBanner2.Text = ""
            myMsgBanner.lblMsgBanner3.Text = ""
            myMsgBanner.Show()
            ' The handler runs on the UI thread, so Refresh is needed to paint the banner before
            ' the long save starts.
            myMsgBanner.Refresh()

            Try
                ' == remove trailing space in AutoSave name for file save
                gAutoSaveNamePrefix = gAutoSaveNamePrefix.Trim

                ' == need to auto-save any unsaved scans in the scan buffers
                If gAutoScanningOn Then
                    ' Auto-scanning is stopped before the buffers are walked, and the banner
                    ' reports it.
                    AutoScanOff()
                    myMsgBanner.lblMsgBanner1.Text = "AutoScan terminated..."
                    myMsgBanner.Refresh()
                End If

                gnSPCNum = 0
                For irow = 0 To BuffArray.Count - 1
                    myScanObj = DirectCast(BuffArray(irow), ScansData.ScanObject)
                    ' A time in column 3 with no file name in column 4 means the buffer holds data
                    ' that was never saved. This relies on grid row irow matching BuffArray item
                    ' irow.
                    If dgScanBuffers(irow, 3).ToString <> "" And dgScanBuffers(irow, 4).ToString = "" Then
                        ScanIDs = SaveBufToFile(CShort(irow), myScanObj, True)       'save unsaved scans to data storage card
                        myMsgBanner.lblMsgBanner2.Text = "Saving " & gAutoSaveFilePath & " ..."
                        myMsgBanner.Refresh()
                        If ScanIDs Then        'if scan saved then change name in buffer grid to saved name, increment index and set RefreshIndices flag
                            myScanObj.mypFileName = gAutoSaveFilePath
                            ' Writes the updated scan object back into the buffer list.
                            BuffArray(irow) = DirectCast(myScanObj, Object)
                            gMainForm.dgScanBuffers(irow, 4) = gstrNameOnly
                            ' Advances the sequence number so the next unsaved buffer gets a new
                            ' automatic name.
                            gAutoSaveIndex += CShort(1)
                            ' Read below to decide whether the Kinetics table must be rebuilt.
                            gRefreshIndices = True
                        Else        'SaveBufToFile failed so clear out the record
                            gMainForm.dgScanBuffers(irow, 4) = ""
                            MsgBox("Error saving file for buffer ID=" & irow & " May be out of disk space. Try moving files to another memory card or PC before attempting to save again.", MsgBoxStyle.Critical, "UniSpec")
                            ' Throwing stops at the first failed buffer. Buffers saved earlier in
                            ' the loop stay saved, and the Catch below returns before any index
                            ' file is touched.
                            Throw New Exception("SaveAutoScan failed")
                        End If
                    End If
                Next
            Catch ex As Exception
                ' The banner is closed here because Return skips the Finally of the later block.
                myMsgBanner.Close()
                ' irow identifies the buffer that was being saved when the error occurred.
                DebugLogWriteLine("btnSaveIndices: error=" & ex.ToString & " for BufID=" & irow, ETrace.eBreif)
                Cursor.Current = Cursors.Default
                Return
            End Try

            'now save data point files by appending the index DAT files
            Try
                sDirName = gstrDefaultDataPath
                ' A series is written only when its setup values are all nonzero. Ratio needs both
                ' numerator and denominator.
                If (gIndexVal.RatioNumerator <> 0) And (gIndexVal.RatioDenominator <> 0) Then 'Save the Ratio index scans to disk file
                    myMsgBanner.lblMsgBanner3.Text = "Saving index file Ratio.dat ..."
                    myMsgBanner.Refresh()
                    ' Space is measured on the folder that receives the index files.
                    DiskInfo = StorageCard.GetDiskFreeSpace(sDirName) 'check for enough room for save file, add CR to data length
                    ' The card must keep more than 5000 bytes beyond the estimate. With a
                    ' 6000-byte estimate that means more than 11000 free bytes. Space is checked
                    ' again before each file, so files appended earlier count against later ones.
                    If (DiskInfo.FreeBytesAvailable - myDataBytes) > 5000 Then
                        ' The True argument opens the file in append mode, so each save adds lines
                        ' after earlier sessions. Code page 1252 is single-byte, so characters
                        ' equal bytes, as the 60-per-point estimate assumes.
                        gswRatio = New StreamWriter(gstrDefaultDataPath & "\Ratio.dat", True, System.Text.Encoding.GetEncoding(1252))
                        ' DateTime(0) marks that no row has been written yet. The first written
                        ' row is then timed against itself and gets 0 Secs. For rows at 10:00:00
                        ' and 10:00:30 the output is 0 Secs, then 30 Secs.
                        DateTimePrev = New DateTime(0)        'init datetime difference to 0
                        ' Each series uses its own Spectra entry (11 to 16) for its row range. The
                        ' same row numbers index both the grid and the value array.
                        For irow = CInt(Spectra(11).MinX) To CInt(Spectra(11).MaxX)
                            If dgScanBuffers(irow, 3).ToString <> "" Then
                                If DateTimePrev = New DateTime(0) Then
                                    DateTimePrev = DateTime.Parse(CStr(dgScanBuffers(irow, 3)))
                                End If
                                StrName = dgScanBuffers(irow, 4).ToString & " " 'get scan name and time from buffer display object
                                StrNum = dgScanBuffers(irow, 3).ToString & " " 'time string
                                ' DateTime.Parse uses the current culture. A time text it cannot
                                ' read throws, and the remaining index files are skipped.
                                DateTimeRow = DateTime.Parse(CStr(dgScanBuffers(irow, 3))) 'convert time to datetime
                                TimeDiff = DateTimeRow.Subtract(DateTimePrev)  'get time difference
                                ' The gap is measured from the last row that was written, not the
                                ' previous grid row, because rows with no time are skipped. A row
                                ' timed earlier than the one before it gives a negative number of
                                ' seconds.
                                DateTimePrev = DateTimeRow 'reset time backup for next time difference
                                'need to get difference between current and previous line's date/time to append to end of line and get name of file from buffer
                                gswRatio.WriteLine(StrName & StrNum & CDbl(TimeDiff.TotalSeconds) & " Secs " & Format4Places(gRatioArray(irow))) 'print filename ' & data to index.dat file
                            End If
                        Next
                        ' Setting the writer to Nothing marks it as finished, so the Finally block
                        ' only closes a writer that a failure left open.
                        gswRatio.Close()
                        gswRatio = Nothing
                    Else 'not enough room for save file
                        ' Throwing here skips every later index file. Files already appended in
                        ' this run are kept.
                        Throw New Exception("No room for " & gstrDefaultDataPath & "\Ratio.dat Please make room or select different directory.")
                    End If
                End If

                ' Normalized difference needs both X and Y set.
                If (gIndexVal.NormDiffX <> 0) And (gIndexVal.NormDiffY <> 0) Then
                    myMsgBanner.lblMsgBanner3.Text = "Saving index file NormDiff.dat ..."
                    myMsgBanner.Refresh()
                    DiskInfo = StorageCard.GetDiskFreeSpace(sDirName) 'check for enough room for save file, add CR to data length
                    If (DiskInfo.FreeBytesAvailable - myDataBytes) > 5000 Then
                        gswNormDif = New StreamWriter(gstrDefaultDataPath & "\NormDiff.dat", True, System.Text.Encoding.GetEncoding(1252))
                        DateTimePrev = New DateTime(0)        'init datetime difference to 0
                        For irow = CInt(Spectra(12).MinX) To CInt(Spectra(12).MaxX)
                            If dgScanBuffers(irow, 3).ToString <> "" Then
                                If DateTimePrev = New DateTime(0) Then
                                    DateTimePrev = DateTime.Parse(CStr(dgScanBuffers(irow, 3)))
                                End If
                                StrName = dgScanBuffers(irow, 4).ToString & " " 'get scan name from buffer display object
                                StrNum = dgScanBuffers(irow, 3).ToString & " " 'time string
                                DateTimeRow = DateTime.Parse(CStr(dgScanBuffers(irow, 3))) 'convert time to datetime
                                TimeDiff = DateTimeRow.Subtract(DateTimePrev)  'get time difference
                                DateTimePrev = DateTimeRow 'reset time backup for next time difference
                                'need to get difference between current and previous line's date/time to append to end of line and get name of file from buffer
                                gswNormDif.WriteLine(StrName & StrNum & CDbl(TimeDiff.TotalSeconds) & " Secs " & Format4Places(gNormDifArray(irow))) 'print filename ' & data to index.dat file
                            End If
                        Next
                        gswNormDif.Close()
                        gswNormDif = Nothing
                    Else
                        Throw New Exception("Not enough room for " & gstrDefaultDataPath & "\NormDiff.dat Please make room or select different directory.")
                    End If
                End If
                ' The experimental index needs all four bands set.
                If (gIndexVal.Band1 <> 0) And (gIndexVal.Band2 <> 0) And (gIndexVal.Band3 <> 0) And (gIndexVal.Band4 <> 0) Then
                    myMsgBanner.lblMsgBanner3.Text = "Saving index file Experimental.dat ..."
                    myMsgBanner.Refresh()
                    DiskInfo = StorageCard.GetDiskFreeSpace(sDirName) 'check for enough room for save file, add CR to data length
                    If (DiskInfo.FreeBytesAvailable - myDataBytes) > 5000 Then
                        gswExper = New StreamWriter(gstrDefaultDataPath & "\Experimental.dat", True, System.Text.Encoding.GetEncoding(1252))
                        DateTimePrev = New DateTime(0)        'init datetime difference to 0
                        For irow = CInt(Spectra(13).MinX) To CInt(Spectra(13).MaxX)
                            If dgScanBuffers(irow, 3).ToString <> "" Then
                                If DateTimePrev = New DateTime(0) Then
                                    DateTimePrev = DateTime.Parse(CStr(dgScanBuffers(irow, 3)))
                                End If
                                StrName = dgScanBuffers(irow, 4).ToString & " " 'get scan name from buffer display object
                                StrNum = dgScanBuffers(irow, 3).ToString & " " 'time string
                                DateTimeRow = DateTime.Parse(CStr(dgScanBuffers(irow, 3))) 'convert time to datetime
                                TimeDiff = DateTimeRow.Subtract(DateTimePrev)  'get time difference
                                DateTimePrev = DateTimeRow 'reset time backup for next time difference
                                'need to get difference between current and previous line's date/time to append to end of line and get name of file from buffer
                                gswExper.WriteLine(StrName & StrNum & CDbl(TimeDiff.TotalSeconds) & " Secs " & Format4Places(gExperArray(irow))) 'print filename ' & data to index.dat file
                            End If
                        Next
                        gswExper.Close()
                        gswExper = Nothing
                    Else
                        Throw New Exception("Not enough room for " & gstrDefaultDataPath & "\Experimental.dat Please make room or select different directory.")
                    End If
                End If
                ' Written only when the derivative is set up.
                If gIndexVal.Derivative <> 0 Then
                    myMsgBanner.lblMsgBanner3.Text = "Saving index file Derivative.dat ..."
                    myMsgBanner.Refresh()
                    DiskInfo = StorageCard.GetDiskFreeSpace(sDirName) 'check for enough room for save file, add CR to data length
                    If (DiskInfo.FreeBytesAvailable - myDataBytes) > 5000 Then
                        gswDeriv = New StreamWriter(gstrDefaultDataPath & "\Derivative.dat", True, System.Text.Encoding.GetEncoding(1252))
                        DateTimePrev = New DateTime(0)        'init datetime difference to 0
                        For irow = CInt(Spectra(14).MinX) To CInt(Spectra(14).MaxX)
                            If dgScanBuffers(irow, 3).ToString <> "" Then
                                If DateTimePrev = New DateTime(0) Then
                                    DateTimePrev = DateTime.Parse(CStr(dgScanBuffers(irow, 3)))
                                End If
                                StrName = dgScanBuffers(irow, 4).ToString & " " 'get scan name from buffer display object
                                StrNum = dgScanBuffers(irow, 3).ToString & " " 'time string
                                DateTimeRow = DateTime.Parse(CStr(dgScanBuffers(irow, 3))) 'convert time to datetime
                                TimeDiff = DateTimeRow.Subtract(DateTimePrev)  'get time difference
                                DateTimePrev = DateTimeRow 'reset time backup for next time difference
                                'need to get difference between current and previous line's date/time to append to end of line and get name of file from buffer
                                gswDeriv.WriteLine(StrName & StrNum & CDbl(TimeDiff.TotalSeconds) & " Secs " & Format4Places(gDerivKinArray(irow))) 'print filename ' & data to index.dat file
                            End If
                        Next
                        gswDeriv.Close()
                        gswDeriv = Nothing
                    Else
                        Throw New Exception("Not enough room for " & gstrDefaultDataPath & "\Derivative.dat Please make room or select different directory.")
                    End If
                End If
                ' Written only when the integral is set up.
                If gIndexVal.Integral <> 0 Then
                    myMsgBanner.lblMsgBanner3.Text = "Saving index file Integral.dat ..."
                    myMsgBanner.Refresh()
                    DiskInfo = StorageCard.GetDiskFreeSpace(sDirName) 'check for enough room for save file, add CR to data length
                    If (DiskInfo.FreeBytesAvailable - myDataBytes) > 5000 Then
                        gswInteg = New StreamWriter(gstrDefaultDataPath & "\Integral.dat", True, System.Text.Encoding.GetEncoding(1252))
                        DateTimePrev = New DateTime(0)        'init datetime difference to 0
                        For irow = CInt(Spectra(15).MinX) To CInt(Spectra(15).MaxX)
                            If dgScanBuffers(irow, 3).ToString <> "" Then
                                If DateTimePrev = New DateTime(0) Then
                                    DateTimePrev = DateTime.Parse(CStr(dgScanBuffers(irow, 3)))
                                End If
                                StrName = dgScanBuffers(irow, 4).ToString & " " 'get scan name from buffer display object
                                StrNum = dgScanBuffers(irow, 3).ToString & " " 'time string
                                DateTimeRow = DateTime.Parse(CStr(dgScanBuffers(irow, 3))) 'convert time to datetime
                                TimeDiff = DateTimeRow.Subtract(DateTimePrev)  'get time difference
                                DateTimePrev = DateTimeRow 'reset time backup for next time difference
                                'need to get difference between current and previous line's date/time to append to end of line and get name of file from buffer
                                gswInteg.WriteLine(StrName & StrNum & CDbl(TimeDiff.TotalSeconds) & " Secs " & Format4Places(gIntegralArray(irow))) 'print filename ' & data to index.dat file
                            End If
                        Next
                        gswInteg.Close()
                        gswInteg = Nothing
                    Else
                        Throw New Exception("Not enough room for " & gstrDefaultDataPath & "\Integral.dat Please make room or select different directory.")
                    End If
                End If
                ' Written only when the average is set up.
                If gIndexVal.Average <> 0 Then
                    myMsgBanner.lblMsgBanner3.Text = "Saving index file Average.dat ..."
                    myMsgBanner.Refresh()
                    DiskInfo = StorageCard.GetDiskFreeSpace(sDirName) 'check for enough room for save file, add CR to data length
                    If (DiskInfo.FreeBytesAvailable - myDataBytes) > 5000 Then
                        gswAve = New StreamWriter(gstrDefaultDataPath & "\Average.dat", True, System.Text.Encoding.GetEncoding(1252))
                        DateTimePrev = New DateTime(0)        'init datetime difference to 0
                        For irow = CInt(Spectra(16).MinX) To CInt(Spectra(16).MaxX)
                            If dgScanBuffers(irow, 3).ToString <> "" Then
                                If DateTimePrev = New DateTime(0) Then
                                    DateTimePrev = DateTime.Parse(CStr(dgScanBuffers(irow, 3)))
                                End If
                                StrName = dgScanBuffers(irow, 4).ToString & " " 'get scan name and time from buffer display object
                                StrNum = dgScanBuffers(irow, 3).ToString & " " 'time string
                                DateTimeRow = DateTime.Parse(CStr(dgScanBuffers(irow, 3))) 'convert time to datetime
                                TimeDiff = DateTimeRow.Subtract(DateTimePrev)  'get time difference
                                DateTimePrev = DateTimeRow 'reset time backup for next time difference
                                'need to get difference between current and previous line's date/time to append to end of line and get name of file from buffer
                                gswAve.WriteLine(StrName & StrNum & CDbl(TimeDiff.TotalSeconds) & " Secs " & Format4Places(gAverageArray(irow))) 'print filename ' & data to index.dat file
                            End If
                        Next
                        gswAve.Close()
                        gswAve = Nothing
                    Else
                        Throw New Exception("Not enough room for " & gstrDefaultDataPath & "\Average.dat Please make room or select different directory.")
                    End If
                End If
                gSoundPlayer.Play()
                ' ScanIDs is always True here, because a False result from SaveBufToFile throws
                ' and returns above. It also stays True when no buffer needed saving.
                If ScanIDs Then
                    MsgBox("All index DAT files saved to " & gstrDefaultDataPath, MsgBoxStyle.Information, "UniSpec")
                End If
                ' Only the Kinetics tab is rebuilt after saving. The other tabs need no action.
                Select Case tcMain.SelectedIndex
                    Case ETabTag.eScan
                    Case ETabTag.eChart
                    Case ETabTag.eKinetics
                        If gRefreshIndices Then
                            BuildKineticsTable()
                        End If
                    Case ETabTag.eIndices
                End Select
            Catch ex As Exception
                ' Any index file written before the failure stays on the card.
                MsgBox("Error saving index file. " & ex.ToString, MsgBoxStyle.Critical, "UniSpec")
                DebugLogWriteLine("btnSaveIndices: " & ex.ToString, ETrace.eBreif)
            Finally
                myMsgBanner.Close()
                ' Close errors are only logged, so they cannot hide the error already reported.
                Try     'close index streams just in case they are open
                    If Not IsNothing(gswRatio) Then gswRatio.Close()
                    If Not IsNothing(gswNormDif) Then gswNormDif.Close()
                    If Not IsNothing(gswExper) Then gswExper.Close()
                    If Not IsNothing(gswDeriv) Then gswDeriv.Close()
                    If Not IsNothing(gswInteg) Then gswInteg.Close()
                    If Not IsNothing(gswAve) Then gswAve.Close()
                Catch ex As Exception
                    DebugLogWriteLine("btnSaveIndeices: while closing index streams " & ex.Message, ETrace.eBreif)
                End Try
            End Try
        End If
        ' Also runs when the user answers No.
        Cursor.Current = Cursors.Default
        Me.btnSaveIndices.Focus()
    End Sub

    Private Sub miFileSaveIndices_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miFileSaveIndices.Click
        ' The menu item shares the button handler.
        btnSaveIndices_Click(sender, e)
    End Sub

#End Region

#Region "Scan events "

    Private Sub btnIndexSetup_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles btnIndexSetup.KeyPress 'chg key entry to button click -.92
        Dim keyAscii As Int32 = CType(Asc(e.KeyChar), Int32)
        ' Enter acts as a click. Other keys go to the number-pad shortcuts.
        If keyAscii = 13 Then 'enter key
            btnIndexSetup_Click(sender, e)
        Else
            NumPadShortcuts(sender, e)
        End If
    End Sub

#End Region

#Region "Indices events "

    Private Sub btnSaveIndices_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles btnSaveIndices.KeyPress
        Dim keyAscii As Int32 = CType(Asc(e.KeyChar), Int32)
        ' Enter acts as a click. Other keys go to the number-pad shortcuts.
        If keyAscii = 13 Then 'enter key
            btnSaveIndices_Click(sender, e)
        Else
            NumPadShortcuts(sender, e)
        End If
    End Sub

#End Region

#Region " Menu item click events "


    Private Sub miPassThru_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miPassThru.Click
        Dim dlg As New PassThruFrm
        dlg.ShowDialog()
    End Sub
#End Region

#End Region


End Class
End Namespace
