' Drives a two-channel serial spectrometer. It loads firmware into the device, sends scan
' settings, reads scans back and decodes them, and runs the trigger output, automatic integration
' time and a serial pass-through. Received bytes arrive by one route: SerialPort_DataReceived
' appends each chunk to pComArrayList, and CAL_WaitFor, CAL_WaitForAny, SerialPort_ScanByteRx and
' the CAL_* scan readers inspect or drain that list while holding a lock on it. Commands go out on
' SerialPort one byte at a time, usually just after CAL_Clear so that old replies cannot answer
' them. Results travel back through globals such as gnBadConnection, gSerialStatus,
' gDetectorInited and gShowSpectra.
Option Explicit On 

Imports System.Threading

Namespace UsDcCfv1_5
Module ACQUIRE

    ''' <summary>
    ''' The device link. SetDefCommParams replaces it with a newly built port every time it runs,
    ''' and DisablePassThru disposes it and leaves it Nothing. Every send in this module writes to
    ''' it directly, so it has to exist and be open before any of them run.
    ''' </summary>
    Public SerialPort As OpenNETCF.IO.Serial.Port
    ''' <summary>
    ''' Second port, always created on COM1:. Only EnablePassThru and LoopingPassThru open it, to
    ''' relay bytes between an external host and the device.
    ''' </summary>
    Public SerialPortExternal As OpenNETCF.IO.Serial.Port

    'for init spectrometer
    Private Const NumPts As Int32 = 256
    'Spectrometer comm
    Private pComArrayList As New ArrayList(100)
    Private pTransQ As New Queue(100)
    Private ADData(256) As Int16
    Private ChanTags(256) As Int16

    ''' <summary>
    ''' Starts timed scanning by setting Timer1 to fire every 10 ms and raising gAutoScanningOn.
    ''' NextScan, DarkScan and DoScanProfile read that flag to stop autoscan on failure and to hold
    ''' back some message boxes while it runs.
    ''' </summary>
    Public Sub AutoScanOn()
        gMainForm.Timer1.Interval = 10
        gMainForm.Timer1.Enabled = True
        gStampTime = -1     'This prevents first scan from being disgarded
        gAutoScanningOn = True
        gMainForm.sbMain.Text = "AutoScanning started."
        ' The two level-auto trigger modes hold one level for the whole autoscan run: high for
        ' eHighLevelAuto and low for eLowLevelAuto. AutoScanOff writes the opposite level.
        If gOutTriggerMode = EOutTrigger.eHighLevelAuto Then
            SetOutputTrigger(True)
        ElseIf gOutTriggerMode = EOutTrigger.eLowLevelAuto Then
            SetOutputTrigger(False)
        End If
    End Sub

    ''' <summary>
    ''' Stops Timer1 and clears gAutoScanningOn. NextScan, DarkScan and DoScanProfile call it when
    ''' initialisation, a save or buffer allocation fails during autoscan.
    ''' </summary>
    Public Sub AutoScanOff()
        gMainForm.Timer1.Enabled = False
        gAutoScanningOn = False
        gMainForm.sbMain.Text = "AutoScanning stopped."
        ' Mirror of AutoScanOn, so eHighLevelAuto ends low and eLowLevelAuto ends high.
        If gOutTriggerMode = EOutTrigger.eHighLevelAuto Then
            SetOutputTrigger(False)
        ElseIf gOutTriggerMode = EOutTrigger.eLowLevelAuto Then
            SetOutputTrigger(True)
        End If
    End Sub

    ''' <summary>
    ''' The data loop runs over the source's NumPoints.
    ''' CopySpectraTypeExcludeData sets NumPoints afterwards.
    ''' </summary>
    Public Sub CopySpectraType(ByRef SPCSource As Int16, ByRef SPCDest As Int16)

        'This procedure copies spectrum 1 to spectrum 2. If the properties of spectrum 2
        'are changed after this procedure is called (assuming it's data is current) it
        'will not affect spectrum 1.

        'First copy the xandy data
        For i As Int16 = 0 To (Spectra(SPCSource).NumPoints - 1)
            ' Only the first NumPoints values of the source row are copied. Values beyond that
            ' count in the destination row keep whatever they held before.
            DataArray(SPCDest, i) = DataArray(SPCSource, i)
        Next i

        ' Called after the value copy, so the destination also ends up with the source's point
        ' count and axis values.
        CopySpectraTypeExcludeData(SPCSource, SPCDest)
    End Sub

    ''' <summary>
    ''' Copies a spectrum slot's description but not its intensity values. NumPoints goes first
    ''' because it bounds the WaveArray loop. Grid positions, axis limits, integration time, gain,
    ''' scale factors and grid Y limits are then copied one field at a time. DataArray rows are
    ''' never touched, which is why CopySpectraType can reuse this routine for everything except the
    ''' values.
    ''' </summary>
    Public Sub CopySpectraTypeExcludeData(ByRef SPCSource As Int16, ByRef SPCDest As Int16)


        'This procedure copies spectrum 1 properties to spectrum 2. If the data
        'for spectrum 2 is changed after this procedure is called (assuming it's data is current) it
        'will not affect spectrum 1.

        'First copy the source waparray which is the spectra needed for averaging
        Spectra(SPCDest).NumPoints = Spectra(SPCSource).NumPoints
        ' The loop uses the count just copied. A source with 0 points copies no axis values. A
        ' count larger than WaveArray's second dimension (2048 columns) raises an
        ' IndexOutOfRangeException.
        For i As Int16 = 0 To (Spectra(SPCDest).NumPoints - 1)
            WaveArray(SPCDest, i) = WaveArray(SPCSource, i)
        Next i

        Spectra(SPCDest).RightGridPos = Spectra(SPCSource).RightGridPos
        Spectra(SPCDest).LeftGridPos = Spectra(SPCSource).LeftGridPos
        Spectra(SPCDest).UpperGridPos = Spectra(SPCSource).UpperGridPos
        Spectra(SPCDest).LowerGridPos = Spectra(SPCSource).LowerGridPos
        Spectra(SPCDest).MinX = Spectra(SPCSource).MinX
        Spectra(SPCDest).MaxX = Spectra(SPCSource).MaxX
        Spectra(SPCDest).MinY = Spectra(SPCSource).MinY
        Spectra(SPCDest).MaxY = Spectra(SPCSource).MaxY
        Spectra(SPCDest).IntegrationTime = Spectra(SPCSource).IntegrationTime
        Spectra(SPCDest).gain = Spectra(SPCSource).gain
        Spectra(SPCDest).XScaleFactor = Spectra(SPCSource).XScaleFactor
        Spectra(SPCDest).YScaleFactor = Spectra(SPCSource).YScaleFactor
        Spectra(SPCDest).GridMinY = Spectra(SPCSource).GridMinY
        Spectra(SPCDest).GridMaxY = Spectra(SPCSource).GridMaxY
    End Sub

    ''' <summary>
    ''' Busy-waits for Ms milliseconds against Timer, which counts seconds since midnight, instead
    ''' of sleeping, so the calling thread spins for the whole interval. Example: Timer = 12.50 and
    ''' Ms = 80 give Temp = 12.58, and the final loop ends once Timer reaches 12.58.
    ''' </summary>
    Public Sub delay(ByRef Ms As Int16)
        Dim Temp As Single
        Temp = CSng(Microsoft.VisualBasic.DateAndTime.Timer + (Ms / 1000))

        ' A target past the end of the day is moved into the next day, and the code first waits
        ' for Timer to wrap. Example: Timer = 86399.95 and Ms = 80 give about 86400.03, which
        ' becomes about 0.03. The inner loop spins until Timer falls below 1000 after midnight,
        ' then the final loop waits until Timer reaches 0.03.
        If Temp > 86399.94 Then
            Temp = Temp - 86400
            Do
                If Microsoft.VisualBasic.DateAndTime.Timer < 1000 Then Exit Do
            Loop While Microsoft.VisualBasic.DateAndTime.Timer > 0
        End If

        ' Empty polling loop. Nothing here yields the processor, unlike the Thread.Sleep waits
        ' used in the rest of the module.
        Do
        Loop Until Temp <= Microsoft.VisualBasic.DateAndTime.Timer
    End Sub

    ''' <summary>
    ''' Plays gSoundPlayer three times, starting each play about 80 ms of busy-waiting after the
    ''' previous one through delay.
    ''' </summary>
    Public Sub ThreeBeep()
        gSoundPlayer.Play()
        delay(80)
        gSoundPlayer.Play()
        delay(80)
        gSoundPlayer.Play()
    End Sub

    ''' <summary>
    ''' Reads one scan through ReadBytes, then cleans temparray in place in three steps. It divides
    ''' by the averaging count, removes an alternating offset between even and odd samples, and
    ''' replaces isolated spikes. The gain and gIntegTime arguments are not read. Any exception is
    ''' logged and clears gShowSpectra, the same flag ReadBytes clears when a scan fails.
    ''' </summary>
    Public Sub SerialAcquisition(ByRef temparray() As Int32, ByRef CBCount As Int32, ByRef gain As Int16, ByRef gIntegTime As Int32, ByRef NumToAverage As Int16)

        Dim temp, temp2 As Single
        Dim Waveindex As Int16
        Dim Watchdogtimer As Int16
        Dim harmslope, byte1, Byte1_2 As Int16
        Dim slope, Byte2 As Int32

        Dim StringMsg As String

        ' gBeepOn is an Int32 used as a flag, so any nonzero value plays the sound.
        If gBeepOn Then
            gSoundPlayer.Play()
        End If

        gStartTickCount = Environment.TickCount   'This is used to measure how long a serial scan takes

        Try
            ReadBytes(temparray, CBCount)
            'Average the data here
            If NumToAverage > 1 Then
                ' Each summed value is divided by the averaging count and rounded by CInt to the
                ' nearest integer, with ties going to even. Example: 1003 over 4 averages is
                ' 250.75, stored as 251.
                For Waveindex = 0 To CBCount - 1
                    temparray(Waveindex) = CInt(temparray(Waveindex) / NumToAverage)
                Next Waveindex
            End If

            'First do photon feedthough correction
            temp = 0
            ' harmslope is a running up/down counter across the pairs. Its change over one pair
            ' shows whether the odd sample sits below both of its even neighbours, above both, or
            ' between them.
            harmslope = 0
            ' Counts twice the number of pairs that qualify for the correction. It decides whether
            ' any correction is made and is also the divisor for the average.
            Watchdogtimer = 0

            ' Samples are handled as (even, odd) pairs at indices 2k and 2k+1. With CBCount = 8
            ' there are four pairs: 0-1, 2-3, 4-5 and 6-7.
            For Waveindex = 0 To CBCount / 2 - 1
                'Find the first point of signal
                If (temparray(2 * Waveindex) < 65535 And temparray(2 * Waveindex) > 0) Then
                    ' A pair is used only when its even sample is strictly between 0 and 65535, so
                    ' zeroed or saturated readings never feed the correction. byte1 keeps the
                    ' counter's value from before this pair.
                    byte1 = harmslope
                    ' First step: a drop from the even sample to the odd one adds 1, anything else
                    ' (including equal values) subtracts 1.
                    If (temparray(2 * Waveindex) > temparray(2 * Waveindex + 1)) Then
                        harmslope = harmslope + 1
                    Else
                        harmslope = harmslope - 1
                    End If
                    ' Second step compares the next even sample with this odd one. The last pair
                    ' has no next sample, so its change can only be plus or minus 1, and it can
                    ' never qualify below.
                    If (Waveindex < (CBCount / 2 - 1)) Then   'The last D-S pair is at CBCount-1 and CBCount
                        If (temparray(2 * Waveindex + 2) > temparray(2 * Waveindex + 1)) Then
                            harmslope = harmslope + 1
                        Else
                            harmslope = harmslope - 1
                        End If
                    End If
                    ' temp2 is the even-minus-odd difference for this pair.
                    temp2 = temparray(2 * Waveindex) - temparray(2 * Waveindex + 1)
                    ' Change of the counter over this pair: +2 when the odd sample is below both
                    ' neighbours, -2 when it is above both, and 0 when the three samples run in
                    ' one direction.
                    Byte1_2 = CShort(harmslope - byte1)  'first harmonic
                    ' Only zigzag pairs whose difference is under about 54.8 in size (square under
                    ' 3000) are averaged. Example: even 1020, odd 1000 and next even 1018 give
                    ' steps +1 and +1, a change of 2, a difference of 20 and a square of 400. So
                    ' 20 is added to the sum and the count grows by 2.
                    If ((Byte1_2 * Byte1_2) = 4) And ((temp2 * temp2) < 3000) Then
                        temp = temp + temp2
                        Watchdogtimer = CShort(Watchdogtimer + 2)
                    End If
                End If
            Next
            ' The correction runs only when the count exceeds 10, that is when at least 6 pairs
            ' qualified. Because the divisor is twice the pair count, temp becomes half the mean
            ' difference. Example: six pairs each differing by 20 give 120 / 12 = 10.
            If (Watchdogtimer > 10) Then
                temp = temp / Watchdogtimer
                ' The half-difference is clamped to the range -30 to +30 before it is applied.
                If (temp > 30) Then
                    temp = 30
                End If
                If (temp < -30) Then
                    temp = -30
                End If
                ' Each valid pair moves toward its middle: temp is taken off the even sample and
                ' added to the odd one. With temp = 10, the pair 1020/1000 becomes 1010/1010.
                ' Validity is tested on the values from before this loop changes them.
                For Waveindex = 0 To CBCount / 2 - 1
                    If (temparray(2 * Waveindex) < 65535 And temparray(2 * Waveindex) > 0) Then
                        temparray(2 * Waveindex) = CInt(temparray(2 * Waveindex) - temp)
                        temparray(2 * Waveindex + 1) = CInt(temparray(2 * Waveindex + 1) + temp)
                    End If
                Next

                'Finally set all points of 65535 to the average of the two adjacent points
                'Changed May 24,2005 Final version should have these loops run over all UniSpec pixels
                '(1024 for a 3648 detector)
                'This is inefficient for testing so will make 1024 points regardless of pixel size
                For Waveindex = 1 To CBCount - 2
                    ' Spike pass over interior points only (index 1 to CBCount-2), for values
                    ' under 3000, and only when the pair correction above ran. A point more than
                    ' 30 above both neighbours, or more than 30 below both, is replaced by the
                    ' neighbours' average. Example: 100, 200, 110 give differences of 100 and 90,
                    ' so 200 becomes 105. The pass runs upward, so a replaced value serves as the
                    ' left neighbour of the next point.
                    If (temparray(Waveindex) < 3000) Then  'Removed 2 for tests
                        slope = CInt(temparray(Waveindex) - temparray(Waveindex - 1))
                        Byte2 = CInt(temparray(Waveindex) - temparray(Waveindex + 1))
                        If (slope > 30 And Byte2 > 30) Or (slope < -30 And Byte2 < -30) Then
                            temparray(Waveindex) = CInt((temparray(Waveindex - 1) + temparray(Waveindex + 1)) / 2)
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            ' Failures in ReadBytes itself are caught inside ReadBytes, so this handler sees
            ' errors raised by the averaging and correction steps.
            StringMsg = String.Format("SerialAcq: {0}", ex.Message)
            DebugLogWriteLine(StringMsg, ETrace.eBreif)
            gShowSpectra = False
        End Try
    End Sub

    ''' <summary>
    ''' Performs one complete serial scan exchange at 9600 and 19200 baud. It first listens for
    ''' unsolicited output. If any arrives, it runs a start-up sequence: it silences the device,
    ''' moves both ends to 19200, sends a fixed load record, and jumps to and starts the device. It
    ''' then requests a scan and collects the reply through SerialPort_ScanByteRx and
    ''' SerialPort_ParseDataReceived. Results reach callers only through globals: gnBadConnection
    ''' (-1 bad, 0 good), gShowSpectra, gstrUserMsg and the decoded values.
    ''' </summary>
    Public Sub ReadBytes(ByRef temparray() As Int32, ByRef NumPoints As Int32)
        Const ESCAPE As Byte = 27

        Dim t1 As DateTime
        Dim t2 As DateTime
        Dim i As Int16
        Dim j As Int32
        Dim BladeString As String
        Dim CurrCharac As String
        Dim TempBuf(0) As Byte
        Dim BladeApp As IO.StreamReader
        Dim StatusForCheck As Int16

        Try
            Dim strMsg As String

            ' Starts out optimistic. Every failed step below sets -1, and the scan step runs only
            ' while the value is still 0.
            gnBadConnection = 0   'will change bad connection flag to true if serial port comm fails
            gShowSpectra = True
            gScanAttempted = True


            Dim port As OpenNETCF.IO.Serial.Port

            DebugLogWriteLineTS("ReadBytes: listen for FW broadcast.", ETrace.eVerbose)
            ' Anything received before the port is reopened is discarded, so only output heard
            ' after the reopen counts as the broadcast.
            CAL_Clear()

            ' The port is reset to 9600 on every call, so a port left at 19200 by an earlier call
            ' is set back before listening. Here and at every later switch, the rate is changed
            ' only while the port is closed.
            port = SerialPort
            If port.IsOpen Then
                port.Close()
                System.Threading.Thread.Sleep(2)
            End If
            port.Settings.BaudRate = OpenNETCF.IO.Serial.BaudRates.CBR_9600
            port.Open()
            ' port is only a local alias. Setting it to Nothing does not close or release
            ' SerialPort.
            port = Nothing

            ' Any data within 1.2 s counts as the broadcast. CAL_WaitForAny leaves those buffers
            ' queued, and the CAL_Clear that follows discards them before the next command.
            If CAL_WaitForAny(1200) Then
                gSerialStatus = ESerialRspStatus.eDone
            Else
                gSerialStatus = ESerialRspStatus.ePending
                DebugLogWriteLine("ReadBytes: no FW broadcast detected, attempting scan.", ETrace.eVerbose)
            End If

            ' Start-up branch. Each command below is followed by a wait for a specific echoed
            ' byte, and gnBadConnection is set to -1 when a wait times out.
            If gSerialStatus = ESerialRspStatus.eDone Then
                t2 = DateTime.Now 'Become more time dependent to prevent interminable loops at the 5 second time out point
                CAL_Clear()
                DebugLogWriteLine("ReadBytes: FW broadcast detected. Sending Attn cmd.", ETrace.eVerbose)
                'Turn off the UniSpec beacon 
                TempBuf(0) = &H1B
                SerialPort.Output = TempBuf
                TempBuf(0) = CByte(Asc("R"))
                SerialPort.Output = TempBuf
                TempBuf(0) = &HFF
                SerialPort.Output = TempBuf
                TempBuf(0) = &H1B
                SerialPort.Output = TempBuf
                TempBuf(0) = CByte(Asc("R"))
                SerialPort.Output = TempBuf

                'First send the M server code then the S code to upload the demand paging code for A and B
                'The M code should take about 12 seconds.
                'Changed from CAL_WaitFor(CByte(Asc("1"))
                'Dec 8,2006.

                If Not CAL_WaitFor(CByte(Asc("1")), 5000) Then
                    DebugLogWriteLine("ReadBytes: timeout to Attn cmd.", ETrace.eBreif)
                    gnBadConnection = -1   'Card probably unconnected so set this as bad connection
                Else
                    ' After the '1' reply the code waits a second and discards the reply bytes. It
                    ' then sends ESC 'B' '2' before reopening the local port at 19200, so the
                    ' device's rate change and the local one follow each other directly.
                    DebugLogWriteLine("ReadBytes: Found 01.01 -- setting UniSpec to 19.2.", ETrace.eVerbose)
                    System.Threading.Thread.Sleep(1000)
                    CAL_Clear()

                    'The UniSpec is sending data at 9600 baud default. Instead of messing with UNHEXTONNI file 
                    'to get the 19200 code just send the code to set the serial port to 19200
                    TempBuf(0) = 27
                    SerialPort.Output = TempBuf
                    System.Threading.Thread.Sleep(1)
                    TempBuf(0) = CByte(Asc("B"))
                    SerialPort.Output = TempBuf
                    System.Threading.Thread.Sleep(1)
                    TempBuf(0) = CByte(Asc("2"))
                    SerialPort.Output = TempBuf
                    System.Threading.Thread.Sleep(1)

                    ' Close, change the rate, reopen, then CAL_Clear drops anything queued around
                    ' the switch so the echo checks below start from an empty queue.
                    SerialPort.Close()
                    System.Threading.Thread.Sleep(1)
                    SerialPort.Settings.BaudRate = OpenNETCF.IO.Serial.BaudRates.CBR_19200
                    DebugLogWriteLine("ReadBytes: setting serial port to 19.2.", ETrace.eVerbose)

                    SerialPort.Open()
                    System.Threading.Thread.Sleep(1)
                    CAL_Clear()

                    DebugLogWriteLine("ReadBytes.FWLoad: start.", ETrace.eVerbose)
                    Try
                        ' Opening the file is the only use of BladeApp. If the file cannot be
                        ' opened, the StreamReader constructor throws, which lands in the catch
                        ' below and marks the connection bad. The bytes actually sent come from
                        ' the literal in BladeString.
                        BladeApp = New System.IO.StreamReader(("\FlashFX Disk\UsScCf_v1.0\UNISPEC.S19"), System.Text.Encoding.GetEncoding(1252))

                        'Send the prep to load cmd
                        TempBuf(0) = ESCAPE
                        SerialPort.Output = TempBuf
                        TempBuf(0) = CByte(Asc("L"))
                        ' ESC 'L' goes in front of the record, the same prefix InitSpectrometer
                        ' sends before it streams a file.
                        SerialPort.Output = TempBuf

                        'Send the master S19
                        BladeString = "S2080100007A0030004CS804000000FB"
                        j = Len(BladeString)
                        ' Each character is sent on its own and the device echoes it. The code
                        ' waits up to 500 ms for the echo, only logs a missing one, and then
                        ' clears the queue so the next wait looks only at newly received bytes.
                        For i = 1 To j
                            CurrCharac = Mid(BladeString, i, 1)
                            ' RTrim of a single space gives an empty string, on which Asc throws.
                            ' The literal contains no spaces.
                            TempBuf(0) = CByte(Asc(RTrim(CurrCharac)))
                            SerialPort.Output = TempBuf
                            If Not CAL_WaitFor(TempBuf(0), 500) Then
                                strMsg = String.Format("ReadBytes: target={0} not echoed..continuing.............", Chr(TempBuf(0)))
                                DebugLogWriteLine(strMsg, ETrace.eBreif)
                            End If

                            'Clear the receive buffer. This is possible because all the
                            'data from the PC is echoed back to the terminal
                            CAL_Clear()
                        Next
                    Catch ex2 As Exception
                        ' Err.Description reports the same exception as ex2. The Finally closes
                        ' the reader whether or not the open succeeded.
                        strMsg = String.Format("ReadBytes.FWLoad: error sending S19={0}", Err.Description)
                        DebugLogWriteLine(strMsg, ETrace.eBreif)
                        gnBadConnection = -1
                    Finally
                        If Not IsNothing(BladeApp) Then
                            BladeApp.Close()
                        End If
                    End Try

                    System.Threading.Thread.Sleep(50)
                    ' Jump and start are sent only if the load did not fail.
                    If gnBadConnection = 0 Then
                        DebugLogWriteLine("ReadBytes.FWJump: sending cmd.", ETrace.eVerbose)
                        TempBuf(0) = &H1B  'EXIT LOAD COMMAND
                        SerialPort.Output = TempBuf
                        TempBuf(0) = CByte(Asc("J"))  'JUMP TO THE USER AREA
                        SerialPort.Output = TempBuf
                        If gSerialStatus = ESerialRspStatus.eError Then
                            DebugLogWriteLine("ReadBytes: setting bad connection flag'", ETrace.eBreif)
                            gnBadConnection = -1
                        ElseIf Not CAL_WaitFor(CByte(Asc(")")), 2000) Then
                            ' If ')' does not arrive within 2 s, 'S' is still sent, but the
                            ' connection is marked bad, so the scan step below is skipped on this
                            ' call.
                            DebugLogWriteLine("ReadBytes: timeout to Jump cmd.", ETrace.eBreif)
                            gnBadConnection = -1   'Card probably unconnected so set this as bad connection
                            DebugLogWriteLine("ReadBytes: attempting to start anyway.", ETrace.eBreif)
                            TempBuf(0) = CByte(Asc("S"))
                            SerialPort.Output = TempBuf
                        Else
                            DebugLogWriteLine("ReadBytes: sending S cmd.", ETrace.eVerbose)
                            TempBuf(0) = CByte(Asc("S"))
                            SerialPort.Output = TempBuf
                        End If
                    End If
                End If
            End If

            ' Scan step. It also runs when no broadcast was heard. In that case the port is still
            ' at 9600 and is moved to 19200 first.
            If (gnBadConnection = 0) Then   ' Ok, so the detector is inited, now do the actual scan

                port = SerialPort
                If port.Settings.BaudRate = OpenNETCF.IO.Serial.BaudRates.CBR_9600 Then
                    port.Close()
                    System.Threading.Thread.Sleep(1)
                    port.Settings.BaudRate = OpenNETCF.IO.Serial.BaudRates.CBR_19200
                    port.Open()
                    System.Threading.Thread.Sleep(1)
                End If
                port = Nothing

                ' Stale bytes are dropped and the single request byte 2 is sent. The framing state
                ' (byte count, bin index and byte-within-bin index) is then reset before any reply
                ' is consumed.
                CAL_Clear()
                DebugLogWriteLine("ReadBytes: sending scan request.", ETrace.eVerbose)
                gSerialStatus = ESerialRspStatus.ePending
                TempBuf(0) = 2
                SerialPort.Output = TempBuf
                gScanBytesReceived = 0
                gNexBin = 0
                gNexByte = 0
                t2 = DateTime.Now

                'Changed TO from 3000 to 5000 12/12/06
                t1 = t2.AddMilliseconds(5000)  'total time to wait for scan response

                ' Polls for up to 5 s, consuming one queued buffer per pass with about 1 ms
                ' between passes. The loop ends as soon as SerialPort_ScanByteRx moves
                ' gSerialStatus to eDone or eError.
                While ((DateTime.Compare(t2, t1) < 0) And (gSerialStatus = ESerialRspStatus.ePending))

                    SerialPort_ScanByteRx()   'Grab each received buffer, one by one and parse the bytes
                    System.Threading.Thread.Sleep(1)
                    t2 = DateTime.Now

                End While

                'If the last byte of the scan was received, then parse out all the
                'received bytes into A-D. Then we're done. Else, socket RX timed out
                'and/or serial port had an error. Try again later.
                If gSerialStatus = ESerialRspStatus.eDone Then
                    ' Parsing happens only after the end marker was framed. An eError from
                    ' overflowing the packed array falls into the branch below together with
                    ' timeouts.
                    SerialPort_ParseDataReceived()   'Now parse the whole thing out
                Else
                    ' StatusForCheck stays at its default 0 on success and is set to NumPts only
                    ' here. The check below therefore marks the connection bad exactly when the
                    ' scan did not complete.
                    StatusForCheck = NumPts

                    DebugLogWriteLine("ReadBytes: timeout to Scan cmd.", ETrace.eBreif)
                    gShowSpectra = False
                    gstrUserMsg = "Incomplete scan data from UniSpec..."

                    'At this point can go into corrective calibration routines
                End If

                If StatusForCheck = NumPts Then
                    gnBadConnection = -1   'Card probably unconnected so set this as bad connection
                Else
                    gnBadConnection = 0   'Card was connected so clear this bad connection
                End If
            End If
        Catch commEx As OpenNETCF.IO.Serial.CommPortException
            ' Serial-port faults report the port number to the user, while other exceptions get a
            ' generic message. Both leave gnBadConnection as it was when the failure happened.
            Dim strMsg As String
            strMsg = String.Format("ReadBytes: Serial port error={0}", commEx.Message)
            DebugLogWriteLine(strMsg, ETrace.eBreif)
            gShowSpectra = False
            gstrUserMsg = "Serial port error......on COM:" & CStr(gnPort)


        Catch ex As Exception
            Dim strMsg As String
            strMsg = String.Format("ReadBytes: error={0}", ex.Message)
            DebugLogWriteLine(strMsg, ETrace.eBreif)
            gShowSpectra = False
            gstrUserMsg = "Error attempting to scan..."

        Finally
            ' The debug log is flushed on every way out, so the entries written during this
            ' exchange reach the file even when the call failed.
            gswDebugLog.Flush()
        End Try

    End Sub

    ''' <summary>
    ''' Replaces SerialPort with a new port named COM&lt;aPortNum&gt;: at aBaud, 8 data bits, no
    ''' parity and one stop bit, and hooks up the error and receive handlers. The old port's
    ''' handlers are removed before it is closed and disposed, so nothing from it reaches the shared
    ''' queue during the swap. Failures are logged and shown through gstrUserMsg. SerialPort may
    ''' then be Nothing or an unopened port.
    ''' </summary>
    Public Sub SetDefCommParams(ByVal aPortNum As Int16, ByVal aBaud As OpenNETCF.IO.Serial.BaudRates)

        Dim strPort As String
        ' Example: aPortNum 2 gives the device name "COM2:".
        strPort = String.Format("COM{0}:", aPortNum)

        Try
            ' Used by InitSpectrometer at 9600 and by the CAL_* scan readers at 115200, so each
            ' rate switch made this way rebuilds the whole port.
            If Not IsNothing(SerialPort) Then
                RemoveHandler SerialPort.OnError, AddressOf SerialPort_OnErrorHdler
                RemoveHandler SerialPort.DataReceived, AddressOf SerialPort_DataReceived
                If SerialPort.IsOpen Then
                    SerialPort.Close()
                    System.Threading.Thread.Sleep(5)
                End If
                SerialPort.Dispose()
                SerialPort = Nothing
            End If

            SerialPort = New OpenNETCF.IO.Serial.Port(strPort)

            If Not IsNothing(SerialPort) Then
                With SerialPort
                    .RThreshold = 1   'Anytime there is a character in the serial port the event will fire.
                    .InputLen = 0     'Will trigger that a receive event happened
                    .SThreshold = 0   'Must be set to zero to allow for TX-empty event to be registered.
                    .Settings.BaudRate = aBaud
                    .Settings.ByteSize = 8
                    .Settings.Parity = OpenNETCF.IO.Serial.Parity.none
                    .Settings.StopBits = OpenNETCF.IO.Serial.StopBits.one

                    ' Handlers are attached before Open, so the first bytes received after opening
                    ' already go through SerialPort_DataReceived into the queue.
                    AddHandler SerialPort.OnError, AddressOf SerialPort_OnErrorHdler
                    AddHandler SerialPort.DataReceived, AddressOf SerialPort_DataReceived

                    System.Threading.Thread.Sleep(5)
                    .Open()
                    System.Threading.Thread.Sleep(1)
                End With
            Else
                Dim strMsg As String
                strMsg = "Could not create " & strPort & " may already be in use."
                DebugLogWriteLine(strMsg, ETrace.eBreif)
                gShowSpectra = False
                gstrUserMsg = strMsg
            End If

        Catch commEx As OpenNETCF.IO.Serial.CommPortException
            Dim strMsg As String
            strMsg = String.Format("SetDefCommParams: Serial port err={0}", commEx.Message)
            DebugLogWriteLine(strMsg, ETrace.eBreif)
            gShowSpectra = False

            gstrUserMsg = "Problem setting " & strPort & " Please power cycle UniSpec."

        Catch ex As Exception
            Dim strMsg As String
            strMsg = String.Format("SetDefCommParams: Serial port err={0}", ex.Message)
            DebugLogWriteLine(strMsg, ETrace.eBreif)
            gShowSpectra = False

            gstrUserMsg = "Problem setting " & strPort & " Please power cycle UniSpec."

        End Try
    End Sub

    ''' <summary>
    ''' Logs only and changes no state.
    ''' </summary>
    Private Sub SerialPort_FlagCharReceived()
        DebugLogWriteLine("Serial port flagchar handler invoked.", ETrace.eBreif)
    End Sub

    ''' <summary>
    ''' Logs only and changes no state.
    ''' </summary>
    Private Sub SerialPort_HighWater()
        DebugLogWriteLine("Serial port highwater handler invoked.", ETrace.eBreif)
    End Sub

    ''' <summary>
    ''' Logs only and changes no state.
    ''' </summary>
    Private Sub SerialPort_PowerEvent()
        DebugLogWriteLine("Serial port powerevent handler invoked.", ETrace.eBreif)
    End Sub

    ''' <summary>
    ''' Raised by the port on a communication error. CAL_RequestScan, CAL_AckScan and CAL_AckScanX
    ''' poll the count it increments. They treat any nonzero value as a reason to resend or give up,
    ''' then reset it to 0. Interlocked keeps this increment whole against those resets.
    ''' </summary>
    Private Sub SerialPort_OnErrorHdler(ByVal aErrMsg As String)
        Dim strMsg As String
        strMsg = String.Format("Serial port err handler invoked. Err={0}", aErrMsg)
        DebugLogWriteLine(strMsg, ETrace.eBreif)
        Interlocked.Increment(gSerialErrors)
    End Sub


    ''' <summary>
    ''' Logs the new DSR state only.
    ''' </summary>
    Private Sub SerialPort_DSRChange(ByVal aVal As Boolean)
        DebugLogWriteLine("Serial port DSR handler invoked. Arg=" & CStr(aVal), ETrace.eBreif)
    End Sub

    ''' <summary>
    ''' Logs the new ring state only.
    ''' </summary>
    Private Sub SerialPort_RingChange(ByVal aVal As Boolean)
        DebugLogWriteLine("Serial port ring handler invoked. Arg=" & CStr(aVal), ETrace.eBreif)
    End Sub

    ''' <summary>
    ''' Logs the new CTS state only.
    ''' </summary>
    Private Sub SerialPort_CTSChange(ByVal aVal As Boolean)
        DebugLogWriteLine("Serial port CTS handler invoked. Arg=" & CStr(aVal), ETrace.eBreif)
    End Sub

    ''' <summary>
    ''' Logs the new RLSD state only.
    ''' </summary>
    Private Sub SerialPort_RLSDChange(ByVal aVal As Boolean)
        DebugLogWriteLine("Serial port RLSD handler invoked. Arg=" & CStr(aVal), ETrace.eBreif)
    End Sub

    ''' <summary>
    ''' Consumes at most one queued receive buffer per call. It appends the buffer's bytes to
    ''' gPackedByteArray and advances a framing state machine that recognises the end of a scan.
    ''' ReadBytes calls it in a loop. It sets gSerialStatus to eDone when the end is found and to
    ''' eError when the packed array fills first.
    ''' </summary>
    Private Sub SerialPort_ScanByteRx()

        ' Locks the same list that SerialPort_DataReceived appends to, so a buffer is never
        ' removed while one is being added. Exit Sub inside SyncLock still releases the lock.
        SyncLock pComArrayList
            Try
                Dim tempbuf() As Byte
                If pComArrayList.Count < 1 Then
                    Exit Sub
                End If

                Dim strMsg As String
                strMsg = String.Format("SP_ScanByteRx: found {0} arrays.", pComArrayList.Count)
                DebugLogWriteLine(strMsg, ETrace.eVerbose)
                ' The oldest buffer is taken first, so bytes stay in arrival order.
                tempbuf = CType(pComArrayList.Item(0), Byte())
                pComArrayList.RemoveAt(0)
                DebugLogWriteLine("SP_ScanByteRx: removing array(0).", ETrace.eVerbose)

                If IsNothing(tempbuf) Then
                    Exit Sub
                End If
                If tempbuf.Length = 0 Then
                    Exit Sub
                End If
                Dim numbytes As Int32 = tempbuf.Length
                Dim idx As Int32

                For idx = 0 To (numbytes - 1)

                    ' Bytes are stored before framing. After eDone the loop carries on through the
                    ' rest of this buffer with the counters reset, while ReadBytes stops calling
                    ' once it sees eDone.
                    gPackedByteArray(gScanBytesReceived) = tempbuf(idx)
                    gScanBytesReceived += 1

                    ' Expects 8, 8 bit ADs, 32 time samples per AD
                    ' There are three bits of information in the LSB of each byte in a bin
                    ' Thus, for byte rx'd with bin post *256 if AND(LastByte>3)
                    If gScanBytesReceived >= gPackedByteArray.Length Then
                        ' gPackedByteArray is declared with upper bound 2112, which gives 2113
                        ' bytes. Reaching that count before the end marker is treated as a fatal
                        ' length error.
                        gSerialStatus = ESerialRspStatus.eError  'This is a fatal scan length error dude!
                        Exit For
                    End If
                    ' Framing rule: each of the NumPts (256) bins takes 1 to 4 bytes. A byte above
                    ' 127 means another byte of the same bin follows, and a fourth byte always
                    ' ends the bin. Example: 0x85 then 0x10 closes a bin after two bytes, and
                    ' 0x90, 0x81, 0xA0, 0x05 closes one after four.
                    If gNexBin < NumPts Then    'for 8, 8 bit A-Ds each with 128 data bytes
                        Select Case gNexByte
                            Case 0, 1, 2
                                If tempbuf(idx) > 127 Then
                                    gNexByte = CInt(gNexByte + 1)
                                Else
                                    gNexBin = CInt(gNexBin + 1)
                                    gNexByte = 0
                                End If
                            Case 3
                                gNexBin = CInt(gNexBin + 1)
                                gNexByte = 0
                        End Select
                    Else
                        ' After the last bin, exactly two more bytes are expected. The second one
                        ' completes the scan and resets the counters. SerialPort_ParseDataReceived
                        ' reads these two bytes as the voltage.
                        If gNexByte = 0 Then
                            gNexByte = CInt(gNexByte + 1)
                        Else
                            gNexByte = 0
                            gNexBin = 0
                            gSerialStatus = ESerialRspStatus.eDone  'last byte found so everything done rx'inf stuff
                            DebugLogWriteLine("SP_ScanByteRx: found last byte of scan.", ETrace.eVerbose)
                        End If
                    End If

                Next

            Catch ex As Exception
                Dim strMsg As String
                strMsg = String.Format("SP_ScanByteRx: err={0}", Err.Description)
                DebugLogWriteLine(strMsg, ETrace.eBreif)
            End Try
        End SyncLock

    End Sub

    'called externally only by routine that makes sure timed out serial dialogs with the detector closed
    Private Sub SerialPort_ParseDataReceived()
        ' Decodes the packed scan bytes into NumPts cumulative values in temparray and a voltage
        ' in gVoltage. It walks the bytes again with the same continuation rule
        ' SerialPort_ScanByteRx used for framing, so the two must stay in step. ReadBytes calls it
        ' only after that framing reached eDone.
        Dim bin As Int32
        Dim DeltaLong As Int32
        Dim bitstring, bytestring As Int32
        Dim Byte3, Byte1, Byte2, Byte4, LoopCountr As Int32
        Dim Waveindex As Int32

        Dim strMsg As String
        strMsg = String.Format("SP_ParseDataRx: parsing {0} bytes.", gScanBytesReceived)
        DebugLogWriteLine(strMsg, ETrace.eVerbose)

        ' Expects 8, 4 bit ADs, 32 time samples per AD
        ' There are three bits of information in the LSB of each byte in a bin
        ' Thus, for byte rx'd with bin post *256 if AND(LastByte>3)
        ' To be safe, parse the whole buffer. This way we make sure that
        ' half received buffer count is consistent across the whole thing
        ' which helps insure we don't get cyclic slips

        If gScanBytesReceived > 0 Then

            For LoopCountr = 0 To (gScanBytesReceived - 1)
                compbuf(LoopCountr) = gPackedByteArray(LoopCountr)

            Next LoopCountr

            '   ***** All other consts are defined in the public module area
            Waveindex = -1
            ' For each bin, the first byte supplies 6 magnitude bits plus a sign bit worth 64.
            ' Each continuation byte, with its top bit removed, adds more magnitude bits at 2^6,
            ' 2^13 and 2^20. The result is a difference from the previous bin. Example: a lone
            ' 0x05 gives +5, a lone 0x45 (69) gives 0 - 69 + 64 = -5, and 0x82, 0x03 gives 2 + 3 *
            ' 64 = 194.
            For bin = 0 To NumPts - 1
                Byte1 = 0
                Byte2 = 0
                Byte4 = 0
                Waveindex = CInt(Waveindex + 1)
                If compbuf(Waveindex) > 127 Then
                    Byte3 = compbuf(Waveindex) - 128
                    Waveindex = CInt(Waveindex + 1)
                    If compbuf(Waveindex) > 127 Then
                        Byte1 = compbuf(Waveindex) - 128
                        Waveindex = CInt(Waveindex + 1)
                        If compbuf(Waveindex) > 127 Then
                            Byte2 = compbuf(Waveindex) - 128
                            Waveindex = CInt(Waveindex + 1)
                            Byte4 = compbuf(Waveindex)
                        Else
                            Byte2 = compbuf(Waveindex)
                        End If
                    Else
                        Byte1 = compbuf(Waveindex)
                    End If
                Else
                    Byte3 = compbuf(Waveindex)
                End If
                bitstring = CInt(Byte4 * 1048576 + Byte2 * 8192 + Byte1 * 64)
                bytestring = Byte3
                If bytestring > 63 Then
                    DeltaLong = CInt(-bitstring - bytestring + 64)
                Else
                    DeltaLong = CInt(bitstring + bytestring)
                End If
                ' Bin 0 is taken as its difference from zero, and every later bin adds its
                ' difference to the bin before it. Example: differences 1000, +5 and -5 give 1000,
                ' 1005 and 1000.
                If bin = 0 Then
                    temparray(bin) = DeltaLong
                Else
                    temparray(bin) = CInt(temparray(bin - 1) + DeltaLong)
                End If
            Next bin

            ' The two bytes after the last bin form a 16-bit count, high byte first, with NumPts
            ' serving as the multiplier 256, and the count is then multiplied by 0.00975. Example:
            ' bytes 2 and 130 give 642 * 0.00975 = 6.2595.
            Waveindex = CInt(Waveindex + 1)
            gVoltage = compbuf(Waveindex) * NumPts
            Waveindex = CInt(Waveindex + 1)
            gVoltage = gVoltage + compbuf(Waveindex)
            gVoltage = CSng(gVoltage * 0.00975)   'This puts the A voltage in volts

            ' If the walk needed more bytes than were received, the user is told the scan is
            ' incomplete. Values already written to temparray are left in place.
            If Waveindex >= gScanBytesReceived Then
                gShowSpectra = False
                gstrUserMsg = "Incomplete scan data from UniSpec..."

            End If
        End If
    End Sub

    ''' <summary>
    ''' Receive handler and the only code here that adds to pComArrayList. Each call reads whatever
    ''' the port holds and appends it as one byte array. All consumers lock the same list, so
    ''' appends and removals never interleave. A Nothing read is only logged.
    ''' </summary>
    Private Sub SerialPort_DataReceived()

        SyncLock pComArrayList
            Try
                Dim tempbuf() As Byte
                tempbuf = SerialPort.Input
                If IsNothing(tempbuf) Then
                    Dim strMsg As String
                    strMsg = String.Format("SP_DataRx: rx nobuf list count={0}", pComArrayList.Count)
                    DebugLogWriteLine(strMsg, ETrace.eVerbose)
                Else
                    pComArrayList.Add(tempbuf)
                    Dim strMsg As String
                    strMsg = String.Format("SP_DataRx: buffersize={0} list count={1}", tempbuf.Length, pComArrayList.Count)
                    DebugLogWriteLine(strMsg, ETrace.eVerbose)
                End If
            Catch commEx As OpenNETCF.IO.Serial.CommPortException
                Dim strMsg As String
                strMsg = String.Format("{0} SP_DataRx: Serial port err={1}", Now, commEx.Message)
                DebugLogWriteLine(strMsg, ETrace.eBreif)
            Catch ex As Exception
                Dim strMsg As String
                strMsg = String.Format("SP_DataRx: err={0}", Err.Description)
                DebugLogWriteLine(strMsg, ETrace.eBreif)
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Clamps the user's requested values into the ranges used here, stores them in the working
    ''' globals and sends them. When gDetectorInited is False it runs the full firmware load through
    ''' InitSpectrometer instead.
    ''' </summary>
    Public Sub SetRequestedScanParams()
        Dim lretVal As Boolean

        Dim blookatdisk As Boolean
        blookatdisk = True

        'This routine set the true global scan parmaters by checking to see if the user
        'entered values are with in range.
        If gReqIntTime > 32767 Then
            ' Integration time is clamped to 40..32767. 32767 is also the largest value the CShort
            ' in the send below accepts.
            gIntegTime = 32767
        ElseIf gReqIntTime < 40 Then
            gIntegTime = 40
        Else
            gIntegTime = gReqIntTime
        End If

        ' The averaging count is at least 1, and integration time multiplied by the count is
        ' capped at 40000. Example: 5000 and 20 give 100000, so the count becomes CShort(40000 /
        ' 5000) = 8.
        If gReqNumtoa < 1 Then
            gNumToAverage = 1
        ElseIf (gReqNumtoa * gIntegTime) > 40000 Then   'We think that links are serial at 100k which is 4 times that of the UniSpec. If UniSpec serial is reset to 460k then up limit to 90,000 again.
            gNumToAverage = CShort(40000 / gIntegTime)
        Else
            gNumToAverage = CShort(gReqNumtoa)
        End If

        ' Intensity above 1023 is capped, but any value under 70 becomes 0 rather than 70.
        ' Example: 50 is sent as 0 and 70 as 70.
        If gReqIntens > 1023 Then
            gIntensity = 1023
        ElseIf gReqIntens < 70 Then
            gIntensity = 0
        Else
            gIntensity = CShort(gReqIntens)
        End If

        'Send params to detector
        If gDetectorInited Then
            ' Scan number 0, interval 10 and flag 1 are fixed in every call in this module.
            SendScanParameters(CShort(gIntegTime), gNumToAverage, gIntensity, 0, 10, 1)
        Else
            'This is an early call prior to data array allocation and form init
            lretVal = InitSpectrometer(CShort(gIntegTime), gNumToAverage, gIntensity, 0, 10, 1, False)
            ' A failed load is reported on the status bar and in a modal box. InitSpectrometer
            ' leaves gDetectorInited False in that case, so the next scan attempt runs the load
            ' again.
            If Not lretVal Then
                gMainForm.sbMain.Text = "Detector initialization FAILED. Please power cycle UniSpec."
                MsgBox("Detector initialization FAILED! Please power cycle UniSpec.", MsgBoxStyle.OKOnly + MsgBoxStyle.Critical, "UniSpec")
            End If
        End If

        ' Cleared every time. ReadBytes is the one place in this module that sets it back to True.
        gShowSpectra = False

    End Sub

    ' New IT,NA,II command for MKC parts 07/2012
    Public Function SendScanParameters(ByVal aIT As Short, ByVal aSPA As Short, ByVal aIntensity As Short, ByVal aScanNum As Short, ByVal aInterval As Short, ByVal aRA As Short) As Boolean

        ' Each value is split into a high byte (integer division by 256) and a low byte
        ' (remainder), and the high byte is sent first. Example: integration time 1500 gives 5 and
        ' 220. A negative argument gives a negative remainder that CByte cannot convert. The
        ' resulting OverflowException is caught below and shown, and the function returns False.
        Dim bHi, bLow, naHi, naLow, ssHi, ssLow, scHi, scLow, iiHi, iiLow, raHi, raLow As Int16
        Dim tempbuf(0) As Byte
        Dim Binsattotal As Boolean

        'Decompose numbers into two elements looking at highest to lowest. This is
        'done so that network isn't forced to transmit ENTER.

        Binsattotal = False  'This insures no go unless IT command sent and echoed...Jan 27,2005
        'MKC now need some more, ranges work just like before right now.

        'Integration Time
        bHi = CShort(aIT \ 256)
        bLow = CShort(aIT Mod 256)
        'Number to average
        naHi = CShort(aSPA \ 256)
        naLow = CShort(aSPA Mod 256)
        'Intensity Pot Value
        ssHi = CShort(aIntensity \ 256)
        ssLow = CShort(aIntensity Mod 256)
        'Scan Number
        scHi = CShort(aScanNum \ 256)
        scLow = CShort(aScanNum Mod 256)
        'Scan Interval
        iiHi = CShort(aInterval \ 256)
        iiLow = CShort(aInterval Mod 256)
        'Reset Flag
        raHi = CShort(aRA \ 256)
        raLow = CShort(aRA Mod 256)

        Try
            Dim port As OpenNETCF.IO.Serial.Port

            ' If SerialPort is Nothing, the property access throws and the generic catch reports
            ' it.
            port = SerialPort

            If Not port.IsOpen Then
                port.Open()
            End If

            'send IT cmd - new startup sequence
            DebugLogWriteLine("SendScanParams: sending cmd.", ETrace.eVerbose)
            ' Command byte 1 starts the exchange. The device must answer with at least one byte
            ' within 5 s before the twelve parameter bytes follow. Without a reply nothing more is
            ' sent and False is returned, with only a log entry.
            tempbuf(0) = &H1
            CAL_Clear()  'This prob. isn't necessary but echo must prob. have been cuasing a timing problem with dual weighted scanning.
            port.Output = tempbuf
            If Not CAL_WaitForAny(5000) Then
                DebugLogWriteLine("SendScanParams: TO waiting for cmd echo", ETrace.eBreif)
            Else
                'MKC CHIP II ONLY
                'send IT msb
                tempbuf(0) = CByte(bHi)
                ' Parameter bytes go out one at a time, mostly with about 2 ms between them. The
                ' order is integration time, averaging count, intensity, scan number, interval and
                ' flag, each with its high byte first.
                port.Output = tempbuf
                System.Threading.Thread.Sleep(2)
                'send IT lsb
                tempbuf(0) = CByte(bLow)
                port.Output = tempbuf
                System.Threading.Thread.Sleep(2)
                'send num to average msb
                tempbuf(0) = CByte(naHi)
                port.Output = tempbuf
                System.Threading.Thread.Sleep(2)
                'send num to average lsb
                tempbuf(0) = CByte(naLow)
                port.Output = tempbuf
                System.Threading.Thread.Sleep(2)

                'send intensity hi
                tempbuf(0) = CByte(ssHi)
                port.Output = tempbuf
                System.Threading.Thread.Sleep(2)
                'send intensity lo
                tempbuf(0) = CByte(ssLow)
                port.Output = tempbuf

                'send scan num high
                tempbuf(0) = CByte(scHi)
                port.Output = tempbuf
                System.Threading.Thread.Sleep(2)
                'send scan num low
                tempbuf(0) = CByte(scLow)
                port.Output = tempbuf
                System.Threading.Thread.Sleep(2)
                'send interval high
                tempbuf(0) = CByte(iiHi)
                port.Output = tempbuf
                System.Threading.Thread.Sleep(2)
                'send interval low
                tempbuf(0) = CByte(iiLow)
                port.Output = tempbuf
                System.Threading.Thread.Sleep(2)

                'send reset flag high
                tempbuf(0) = CByte(raHi)
                port.Output = tempbuf
                System.Threading.Thread.Sleep(2)
                'send reset flag low
                tempbuf(0) = CByte(raLow)
                port.Output = tempbuf
                ' True only once all twelve bytes were written without an exception.
                Binsattotal = True
            End If
            port = Nothing

        Catch commEx As OpenNETCF.IO.Serial.CommPortException

            ' Deal with the error
            Dim strMsg As String
            strMsg = "Serial port error sending scan params: " & commEx.Message
            ' Both failure paths block on a modal message box before the function returns False.
            MsgBox(strMsg, MsgBoxStyle.OKOnly + MsgBoxStyle.Critical, "UniSpec")
            DebugLogWriteLine(strMsg, ETrace.eBreif)

        Catch ex2 As Exception
            ' Deal with the error
            Dim strMsg As String
            strMsg = "Serial port error sending scan params: " & ex2.Message
            MsgBox(strMsg, MsgBoxStyle.OKOnly + MsgBoxStyle.Critical, "UniSpec")
            DebugLogWriteLine(strMsg, ETrace.eBreif)

        Finally
        End Try
        Return Binsattotal
    End Function

    ''' <summary>
    ''' Sends a 40 ms, single-scan setting, takes a probe scan with it, then picks and sends an
    ''' integration time. The caller's averaging count is restored.
    ''' </summary>
    Public Sub AutoSetIntegration()
        ' Scale factor from the probe. When the probe fails it stays 0, and after the rounding and
        ' clamping below that yields 40 ms.
        Dim favgToUse As Single
        Dim TempToa As Int16
        Dim strTemp As String

        Try
            ' The caller's averaging count is saved before the probe forces a single scan at 40
            ' ms. It is restored, and capped if needed, before the final send.
            TempToa = gNumToAverage
            gNumToAverage = 1
            gIntegTime = 40
            If gDetectorInited Then
                ' The probe settings are sent only when the device is initialised. Otherwise the
                ' probe scan below runs without them being sent.
                SendScanParameters(CShort(gIntegTime), gNumToAverage, gIntensity, 0, 10, 1)
            End If
            If (gBeepOn) Then
                gSoundPlayer.Play()
            End If
            ' A 40 ms probe scan gives the factor that brings its brighter peak to gITLevel percent
            ' of 65535. A failed probe leaves it at 0.
            Dim probe As New ScansData.ScanObject(CStr(2000), "Data", Nothing, Nothing, CShort(0), CShort(0), CSng(0), CSng(0), CSng(0.0), CSng(0), CSng(0), CSng(0))
            ' The probe is decoded into spectrum slot 20. The peak is taken over DataArray rows 10
            ' and 20 together and starts from 1, so a dark probe cannot cause a division by zero.
            If CAL_AckScanX(probe.m_RawBytes, gScanTimeoutMs) Then
                probe.CopyToSpectraArrays(20, False)
                Dim peak As Double = 1
                For k As Integer = 0 To Spectra(20).NumPoints - 1
                    peak = Math.Max(peak, Math.Max(DataArray(10, k), DataArray(20, k)))
                Next k
                ' Example: gITLevel 80 and a peak of 5000 give 65535 * 0.8 / 5000 = 10.4856.
                favgToUse = CSng(65535 * (gITLevel / 100) / peak)
            End If
            ' The new time is 40 ms times the factor, rounded down to a multiple of 100 ms.
            ' Continuing the example: 40 * 10.4856 = 419.4, CInt gives 419, and Int(4.19) * 100 =
            ' 400. Any result under 100 becomes 0 here and is raised to 40 below.
            gIntegTime = CInt(40 * favgToUse)
            gIntegTime = CInt(Int(gIntegTime / 100) * 100)

            ' The upper limit here is 10000, lower than the 32767 that SetRequestedScanParams
            ' allows.
            If gIntegTime > 10000 Then
                gIntegTime = 10000
            ElseIf gIntegTime < 40 Then
                gIntegTime = 40
            End If
            ' The restored count is capped so that count times time stays at or below 40000. With
            ' 400 ms, at most 100 averages are allowed.
            gNumToAverage = TempToa
            If (gNumToAverage * gIntegTime) > 40000 Then   'We think that links are serial at 100k which is 4 times that of the UniSpec. If UniSpec serial is reset to 460k then up limit to 90,000 again.
                gNumToAverage = CShort(40000 / gIntegTime)
            End If
            'This set the true global scan parmaters by checking to see if the user
            'entered values are with in range.
            SendScanParameters(CShort(gIntegTime), gNumToAverage, gIntensity, 0, 10, 1)
        Catch ex As Exception
            strTemp = String.Format("{0} Error doing auto set integration. Retry Preferences Dialog.", ex.Message)
            DebugLogWriteLine(strTemp & "Scan params probably not sent.", ETrace.eBreif)
            MsgBox(strTemp, MsgBoxStyle.OKOnly + MsgBoxStyle.Exclamation, "UniSpec")
        Finally
        End Try
    End Sub

    Private Sub SerialPort_TxDone()

    End Sub

    'Clear all buffers
    Private Sub CAL_Clear()
        ' Discards every buffer received so far. It runs before each command whose reply is
        ' awaited and after each echoed firmware character. CAL_WaitFor and CAL_WaitForAny only
        ' read the queue without removing anything, so without this they would match old bytes.
        SyncLock pComArrayList
            Try
                Dim strMsg As String
                strMsg = String.Format(" CAL_Clear: discarding {0} arrays", pComArrayList.Count)
                DebugLogWriteLine(strMsg, ETrace.eVerbose)
                pComArrayList.Clear()
            Catch ex As Exception
                Dim strMsg As String
                strMsg = String.Format("CAL_Clear: err={0}", ex.Message)
                DebugLogWriteLine(strMsg, ETrace.eBreif)
            End Try
        End SyncLock
    End Sub


    'Wait for specified byte
    Private Function CAL_WaitFor(ByVal aTarget As Byte, ByVal aTOms As Int32) As Boolean
        ' Returns True once aTarget appears anywhere in the queued buffers within aTOms ms,
        ' checking again about every millisecond. Buffers are only read, never removed. It also
        ' leaves gSerialStatus at eDone on success or ePending on timeout, and some callers read
        ' that value afterwards.
        Dim endFound As Boolean

        endFound = False

        Dim t1 As DateTime  'current time
        Dim t2 As DateTime  'end time
        t1 = DateTime.Now
        t2 = t1.AddMilliseconds(aTOms)

        Try
            Dim strMsg As String
            Dim count, arraycount, alen As Int32
            Dim TempBuf() As Byte
            Dim Index As Int32

            gSerialStatus = ESerialRspStatus.ePending

            While ((DateTime.Compare(t1, t2) < 0) And (gSerialStatus = ESerialRspStatus.ePending))
                SyncLock pComArrayList
                    Try
                        count = pComArrayList.Count
                        If count > 0 Then
                            For arraycount = 0 To (count - 1)
                                TempBuf = CType(pComArrayList.Item(arraycount), Byte())
                                alen = TempBuf.Length
                                If alen > 0 Then
                                    For Index = 0 To alen - 1

                                        ' Any occurrence counts, including one inside an unrelated
                                        ' reply. A match stops both the byte scan and the buffer
                                        ' scan at once.
                                        If TempBuf(Index) = aTarget Then
                                            gSerialStatus = ESerialRspStatus.eDone
                                            endFound = True
                                            strMsg = String.Format("CAL_WaitFor: found ............... target={0}", Chr(aTarget))
                                            DebugLogWriteLine(strMsg, ETrace.eVerbose)

                                            Exit For
                                        End If
                                    Next
                                End If

                                If gSerialStatus = ESerialRspStatus.eDone Then Exit For
                            Next
                        End If

                    Catch ex As Exception
                        strMsg = String.Format("CAL_WaitFor: err={0}", ex.Message)
                        DebugLogWriteLine(strMsg, ETrace.eBreif)
                    End Try
                End SyncLock

                If gSerialStatus <> ESerialRspStatus.eDone Then
                    System.Threading.Thread.Sleep(1)
                End If

                t1 = DateTime.Now
            End While

        Catch commEx As OpenNETCF.IO.Serial.CommPortException
            Dim strMsg As String
            strMsg = String.Format("CAL_WaitFor: OpenNETCF err={0}", commEx.Message)
            DebugLogWriteLine(strMsg, ETrace.eBreif)
        Catch ex As Exception
            Dim strMsg As String
            strMsg = String.Format("CAL_WaitFor: err={0}", ex.Message)
            DebugLogWriteLine(strMsg, ETrace.eBreif)
        Finally
        End Try

        Return endFound
    End Function

    'Wait for any bytes to return
    Private Function CAL_WaitForAny(ByVal aTOms As Int32) As Boolean
        ' Returns True as soon as at least one received buffer is queued, polling about every 2 ms
        ' for up to aTOms. Like CAL_WaitFor, it leaves the buffers in place and sets gSerialStatus
        ' to eDone or leaves it at ePending.
        Dim endFound As Boolean

        endFound = False

        Dim t1 As DateTime  'current time
        Dim t2 As DateTime  'end time
        t1 = DateTime.Now
        t2 = t1.AddMilliseconds(aTOms)

        gSerialStatus = ESerialRspStatus.ePending

        While ((DateTime.Compare(t1, t2) < 0) And (gSerialStatus = ESerialRspStatus.ePending))
            SyncLock pComArrayList
                Try
                    Dim llen As Int32
                    llen = pComArrayList.Count
                    If llen > 0 Then
                        gSerialStatus = ESerialRspStatus.eDone
                        endFound = True
                        Dim strMsg As String
                        strMsg = String.Format("CAL_WaitForAny: found {0} arrays.", llen)
                        DebugLogWriteLine(strMsg, ETrace.eVerbose)
                    End If
                Catch ex As Exception
                    Dim strMsg As String
                    strMsg = String.Format("CAL_WaitForAny: err={0}", ex.Message)
                    DebugLogWriteLine(strMsg, ETrace.eBreif)
                End Try
            End SyncLock

            If gSerialStatus <> ESerialRspStatus.eDone Then
                System.Threading.Thread.Sleep(2)
            End If

            t1 = DateTime.Now
        End While

        Return endFound
    End Function

    'Request the specified buffer
    Public Function CAL_RequestScan(ByRef aBuffer() As Byte, ByVal aTOms As Int32) As Boolean
        ' Requests one scan with byte 2 and collects 1056 bytes (16 blocks of 66) into aBuffer. It
        ' asks for each further block with byte 5 whenever a whole number of blocks has arrived.
        ' The deadline is renewed after each request, so aTOms limits the wait for each block, not
        ' for the whole scan. If gDetectorInited is False, it only rebuilds the port at 115200 and
        ' sets the flag.
        Dim scanSuccess As Boolean
        ' bufIndex is an Int16 starting at 0. It is both the write position in aBuffer and the
        ' running total of bytes received.
        Dim bufIndex As Int16
        Dim recvdBunchCt, bunchIndex As Int16
        Dim popIndex, recvPopCt, bufPopCt As Int32
        Dim TempBuf() As Byte
        Dim BufIndex2 As Int32
        Dim tempbyte(0) As Byte, serError As Int32
        Dim respStat As ESerialRspStatus

        scanSuccess = False

        Dim t1 As DateTime  'current time
        Dim t2 As DateTime  'end time
        t1 = DateTime.Now
        t2 = t1.AddMilliseconds(aTOms)

        serError = 0

        Try

            If Not gDetectorInited Then
                SetDefCommParams(gnPort, OpenNETCF.IO.Serial.BaudRates.CBR_115200)
                gDetectorInited = True
            End If
            DebugLogWriteLineTS("*************  starting dual channel scan ************", ETrace.eVerbose)
            tempbyte(0) = 2
            SerialPort.Output = tempbyte
            ' The queue is cleared after the request byte goes out, so only bytes queued after
            ' this point are collected.
            CAL_Clear()
            System.Threading.Thread.Sleep(20)

            respStat = ESerialRspStatus.ePending
            ' Reset here so that only errors raised during this scan take the retry path below.
            gSerialErrors = 0
            While ((DateTime.Compare(t1, t2) < 0) And (respStat = ESerialRspStatus.ePending))

                SyncLock pComArrayList
                    Try
                        recvPopCt = pComArrayList.Count
                        recvdBunchCt = 0
                        If recvPopCt > 0 Then
                            ' Every queued buffer is drained in order and appended to aBuffer.
                            For popIndex = 0 To recvPopCt - 1
                                TempBuf = CType(pComArrayList.Item(0), Byte())
                                pComArrayList.RemoveAt(0)
                                bufPopCt = TempBuf.Length
                                DebugLogWriteLine(("Req_Scan: buflen= " & CStr(bufPopCt)), ETrace.eVerbose)

                                If bufPopCt > 0 Then
                                    recvdBunchCt = CShort(bufPopCt)
                                    For BufIndex2 = 0 To bufPopCt - 1
                                        aBuffer(bufIndex) = (TempBuf(BufIndex2))
                                        bufIndex = CShort(bufIndex + 1)
                                        ' Filling aBuffer counts as an error, so aBuffer must be
                                        ' longer than 1056 bytes for the done check below ever to
                                        ' be reached.
                                        If bufIndex >= aBuffer.Length Then
                                            respStat = ESerialRspStatus.eError  'This is a fatal scan length error dude!
                                            Exit For
                                        End If

                                        ' 1056 = 16 blocks * 66 bytes. Later bytes in the same
                                        ' buffer are still copied.
                                        If bufIndex >= 1056 Then
                                            respStat = ESerialRspStatus.eDone  'Scan is done we got all the bytes
                                        End If
                                    Next BufIndex2
                                End If

                                If respStat = ESerialRspStatus.eError Then Exit For
                            Next popIndex
                        End If
                    Catch ex As Exception
                        Dim strMsg As String
                        strMsg = String.Format("CAL_ReqScan withinWhile: err={0}", ex.Message)
                        DebugLogWriteLine(strMsg, ETrace.eBreif)
                        respStat = ESerialRspStatus.eError
                    End Try
                End SyncLock

                serError = gSerialErrors

                ' The next block is requested when this pass received data, the total is a whole
                ' number of 66-byte blocks and fewer than 16 requests were sent, or when a serial
                ' error was counted. Example: after 132 bytes (2 blocks) with bunchIndex 1, byte 5
                ' is sent and bunchIndex becomes 2.
                If (((recvdBunchCt > 0) And (bufIndex > 0) And (bufIndex Mod 66 = 0) And (bunchIndex < 16)) Or serError) Then   'Try to resync and ask for next block
                    tempbyte(0) = 5
                    SerialPort.Output = tempbyte
                    bunchIndex = CShort(bunchIndex + 1)
                    ' On a serial error the count is reset and the reader waits 100 ms. If this
                    ' brings the request count to 16, the scan ends as an error.
                    If serError Then
                        Interlocked.Exchange(gSerialErrors, 0)
                        System.Threading.Thread.Sleep(100)
                        If bunchIndex = 16 Then respStat = ESerialRspStatus.eError
                    Else
                        System.Threading.Thread.Sleep(10)
                    End If
                    ' Each request restarts the per-block timeout.
                    t2 = t1.AddMilliseconds(aTOms)
                Else
                    System.Threading.Thread.Sleep(1)
                End If

                t1 = DateTime.Now
            End While

        Catch commEx As OpenNETCF.IO.Serial.CommPortException
            Dim strMsg As String
            strMsg = String.Format("Req_Scan: OpenNETCF err={0}", commEx.Message)
            DebugLogWriteLine(strMsg, ETrace.eBreif)
            respStat = ESerialRspStatus.eError

        Catch ex As Exception
            Dim strMsg As String
            strMsg = String.Format("Req_Scan outsideWhile: err={0}", ex.Message)
            DebugLogWriteLine(strMsg, ETrace.eBreif)
            respStat = ESerialRspStatus.eError

        Finally
        End Try

        ' Timeout is checked first, so a scan that ran out of time reports how many of the 16
        ' block requests were still outstanding.
        If DateTime.Compare(t1, t2) >= 0 Then
            DebugLogWriteLine(("CAL_ReqScan: ------request timed out: bunches remaining to RX=" & CStr(16 - bunchIndex)), ETrace.eBreif)
            scanSuccess = False
        ElseIf respStat <> ESerialRspStatus.eDone Then
            DebugLogWriteLine(("CAL_ReqScan: -----request incountered ERROR: bunches requested=" & CStr(bunchIndex)), ETrace.eBreif)
            scanSuccess = False
        Else
            scanSuccess = True
        End If
        Return scanSuccess
    End Function

    'Request the specified buffer
    Public Function CAL_AckScan(ByRef aBuffer() As Byte, ByVal aTOms As Int32) As Boolean
        ' Block-by-block scan reader. It sends 2, then fills aBuffer in 66-byte blocks at offset
        ' block * 66, acknowledges each complete block with byte 5 and returns True after 16. On a
        ' timeout or serial error it sends byte 6, empties the queue and restarts the current
        ' block. A fourth such event for the same block ends the read with False.
        Dim scanSuccess As Boolean
        Dim bufIndex, bunchIndex As Int32
        Dim TempBuf() As Byte
        Dim arrayCount, bufPopCt As Int32
        Dim Index As Int32
        Dim outputBuf() As Byte
        Dim respStat As ESerialRspStatus
        scanSuccess = False

        Dim t1 As DateTime  'current time
        Dim t2 As DateTime  'end time
        t1 = DateTime.Now
        t2 = t1.AddMilliseconds(aTOms)

        ReDim outputBuf(0)
        bunchIndex = 0

        Dim nakIndex As Int32
        nakIndex = 0
        Try

            If Not gDetectorInited Then
                SetDefCommParams(gnPort, OpenNETCF.IO.Serial.BaudRates.CBR_115200)
                gDetectorInited = True
            End If

            CAL_Clear()
            outputBuf(0) = 2
            SerialPort.Output = outputBuf
            System.Threading.Thread.Sleep(30)

            respStat = ESerialRspStatus.ePending
            gSerialErrors = 0
            While True

                ' The lock is taken with Monitor rather than SyncLock and released on both
                ' branches before any sleeping or sending.
                Monitor.Enter(pComArrayList)
                bufPopCt = pComArrayList.Count
                If bufPopCt = 0 Then
                    Monitor.Exit(pComArrayList)
                    System.Threading.Thread.Sleep(1)
                Else
                    For arrayCount = 0 To (bufPopCt - 1)
                        ' Only one block is assembled per pass. Once 66 bytes are in, the rest of
                        ' that buffer is discarded along with it, and any later buffers stay
                        ' queued for the next block.
                        TempBuf = CType(pComArrayList.Item(0), Byte())
                        pComArrayList.RemoveAt(0)
                        Dim bufPopCt2 As Int32
                        bufPopCt2 = TempBuf.Length
                        DebugLogWriteLine(("CAL_AckScan: buflen= " & CStr(bufPopCt2) & " count left=" & CStr(pComArrayList.Count)), ETrace.eVerbose)
                        If bufPopCt2 > 0 Then
                            For Index = 0 To bufPopCt2 - 1
                                ' Example: block 3, byte 10 lands at 3 * 66 + 10 = 208. aBuffer
                                ' must hold at least 16 * 66 = 1056 bytes.
                                aBuffer(bunchIndex * 66 + bufIndex) = TempBuf(Index)
                                bufIndex = bufIndex + 1
                                If bufIndex = 66 Then
                                    Exit For
                                End If
                            Next Index
                        End If

                        If bufIndex = 66 Then
                            Exit For
                        End If
                    Next arrayCount
                    Monitor.Exit(pComArrayList)
                End If

                ' A complete block is acknowledged, the timeout is renewed and the nak counter
                ' restarts, so the limit of three naks applies to each block separately.
                If bufIndex = 66 Then
                    outputBuf(0) = 5
                    SerialPort.Output = outputBuf
                    System.Threading.Thread.Sleep(1)
                    t2 = t1.AddMilliseconds(aTOms)
                    bufIndex = 0
                    bunchIndex = bunchIndex + 1
                    nakIndex = 0
                    DebugLogWriteLine(("Cal_AckScan: sent ack=" & CStr(bunchIndex)), ETrace.eBreif)
                    If bunchIndex >= 16 Then
                        scanSuccess = True
                        Exit While
                    End If
                End If

                If (DateTime.Compare(t1, t2) > 0) Or gSerialErrors Then
                    If (nakIndex >= 3) Then Exit While
                    outputBuf(0) = 6
                    SerialPort.Output = outputBuf
                    System.Threading.Thread.Sleep(1)
                    Monitor.Enter(pComArrayList)
                    ' Bytes of the interrupted block are thrown away and bufIndex returns to 0, so
                    ' the next bytes received are written from the start of the same block.
                    pComArrayList.Clear()
                    Monitor.Exit(pComArrayList)
                    t2 = t1.AddMilliseconds(aTOms)
                    bufIndex = 0
                    gSerialErrors = 0
                    nakIndex = nakIndex + 1
                    DebugLogWriteLine(("Cal_AckScan: sent nak=" & CStr(nakIndex)), ETrace.eBreif)
                End If
                t1 = DateTime.Now
            End While

        Catch commEx As OpenNETCF.IO.Serial.CommPortException
            Dim strMsg As String
            strMsg = String.Format("CAL_AckScan: OpenNETCF err={0}", commEx.Message)
            DebugLogWriteLine(strMsg, ETrace.eBreif)
            respStat = ESerialRspStatus.eError

        Catch ex As Exception
            Dim strMsg As String
            strMsg = String.Format("CAL_AckScan generic err={0}", ex.Message)
            DebugLogWriteLine(strMsg, ETrace.eBreif)
            respStat = ESerialRspStatus.eError

        End Try

        ' Any exception returns False, since scanSuccess is set only after the 16th block.
        Return scanSuccess

    End Function

    'Request the specified buffer
    Public Function CAL_AckScanX(ByRef aBuffer() As Byte, ByVal aTOms As Int32) As Boolean
        ' Scan reader used by NextScan, DarkScan and both auto-integration routines. Every 2 ms it
        ' moves all queued buffers into a local staging array, then copies out each complete
        ' 66-byte block to aBuffer and acknowledges it with byte 5. After 16 blocks (1056 bytes)
        ' it returns True. A timeout or serial error sends byte 6 and empties the staging array,
        ' and the third such event in a row ends the read with False.
        Dim scanSuccess As Boolean
        Dim bunchIndex As Int32
        ' Staging array of 2001 bytes. If more than that piles up without being consumed,
        ' Array.Copy throws, and the read ends with False through the catch.
        Dim transQLen(2000) As Byte
        Dim TempBuf() As Byte
        Dim arrayCount, bufPopCt, copyLen As Int32
        Dim lastLoc As Int32 = 0
        Dim strMsg As String
        Dim QueueLength As Int32 = 0
        Dim outputBuf(0) As Byte
        Dim returnIndex As Int32
        Dim nakIndex As Int32

        scanSuccess = False

        Dim t1 As DateTime  'current time
        Dim t2 As DateTime  'end time
        t1 = DateTime.Now
        t2 = t1.AddMilliseconds(aTOms)

        bunchIndex = 0
        nakIndex = 0

        Try

            If Not gDetectorInited Then
                SetDefCommParams(gnPort, OpenNETCF.IO.Serial.BaudRates.CBR_115200)
                gDetectorInited = True
            End If

            ' The queue is cleared before the request byte, so no staged byte predates the
            ' request.
            CAL_Clear()
            outputBuf(0) = 2
            SerialPort.Output = outputBuf
            ' Reset so that an error counted before this scan does not cause an immediate nak.
            gSerialErrors = 0

            While True

                System.Threading.Thread.Sleep(2)

                'Add whatever's in pComArrayList to current transfer queue
                Monitor.Enter(pComArrayList)
                Try
                    bufPopCt = pComArrayList.Count
                    For arrayCount = 0 To (bufPopCt - 1)
                        TempBuf = CType(pComArrayList.Item(0), Byte())
                        pComArrayList.RemoveAt(0)
                        copyLen = TempBuf.Length
                        ' New bytes are appended after those already staged. lastLoc marks how far
                        ' the staged bytes have been consumed.
                        System.Array.Copy(TempBuf, 0, transQLen, QueueLength, copyLen)
                        QueueLength = QueueLength + copyLen
                    Next arrayCount
                Finally
                    Monitor.Exit(pComArrayList)
                End Try

                'Check for error conditions then return
                If (DateTime.Compare(t1, t2) > 0) Or gSerialErrors Then

                    ' The third failure in a row without a completed block gives up.
                    If (nakIndex >= 2) Then
                        DebugLogWriteLine(("CAL_AckScanX: naks=2 give up."), ETrace.eBreif)
                        Exit While
                    End If

                    outputBuf(0) = 6
                    SerialPort.Output = outputBuf
                    t2 = t1.AddMilliseconds(aTOms)
                    nakIndex = nakIndex + 1
                    ' Staged bytes are dropped, but bunchIndex and returnIndex are kept. Blocks
                    ' already accepted stay in aBuffer, and the next complete block is written
                    ' right after them.
                    lastLoc = 0
                    QueueLength = 0

                    If gSerialErrors Then
                        gSerialErrors = 0
                        DebugLogWriteLine(("Cal_AckScanX: serial port error, sent nak=" & CStr(nakIndex)), ETrace.eBreif)
                    Else
                        DebugLogWriteLine(("Cal_AckScanX: timeout error, sent nak=" & CStr(nakIndex)), ETrace.eBreif)
                    End If
                Else

                    'Process transQ
                    Do While ((QueueLength - lastLoc) >= 66)
                        ' Example: the fifth block (bunchIndex 4) is copied to aBuffer positions
                        ' 264 through 329.
                        System.Array.Copy(transQLen, lastLoc, aBuffer, returnIndex, 66)
                        outputBuf(0) = 5
                        SerialPort.Output = outputBuf
                        System.Threading.Thread.Sleep(1)
                        lastLoc = lastLoc + 66
                        returnIndex = returnIndex + 66
                        ' Any bytes staged beyond this block are logged and discarded, so the next
                        ' block comes only from bytes received after this acknowledgement.
                        ' Example: with 70 bytes staged, the 4 extra bytes are skipped. A nonzero
                        ' difference converts to True here.
                        If QueueLength - lastLoc Then
                            DebugLogWriteLine(("CAL_AckScanX: bytes discarded=" & CStr(QueueLength - lastLoc)), ETrace.eBreif)
                            lastLoc = QueueLength
                        End If
                        ' Each accepted block renews the per-block timeout and clears the failure
                        ' count.
                        t2 = t1.AddMilliseconds(aTOms)
                        bunchIndex = bunchIndex + 1
                        nakIndex = 0
                        If (bunchIndex >= 16) Then
                            scanSuccess = True
                            Exit While
                        End If
                    Loop
                End If
                t1 = DateTime.Now
            End While

        Catch commEx As OpenNETCF.IO.Serial.CommPortException
            strMsg = String.Format("CAL_AckScan: OpenNETCF err={0}", commEx.Message)
            DebugLogWriteLine(strMsg, ETrace.eBreif)

        Catch ex As Exception
            strMsg = String.Format("CAL_AckScan generic err={0}", ex.Message)
            DebugLogWriteLine(strMsg, ETrace.eBreif)

        End Try

        Return scanSuccess

    End Function
    ''' <summary>
    ''' Loads firmware into both detector channels, with aHiSpd choosing which pair of S19 files is
    ''' used. It resets the channels, then loads channel A and channel B (selected with 'Y') in
    ''' turn. For each it moves both ends to 115200, streams the file one character at a time with
    ''' echo checks, jumps to it, starts it and sends the scan parameters. 'Z' is sent at the end.
    ''' It returns True only if channel B was started and no step set gnBadConnection to -1, and it
    ''' clears gDetectorInited on failure so callers retry.
    ''' </summary>
    Public Function InitSpectrometer(ByVal aIT As Short, ByVal aSPA As Short, ByVal aIntensity As Short, ByVal aScanNun As Short, ByVal aInterval As Short, ByVal aRA As Short, ByVal aHiSpd As Boolean) As Boolean
        Dim droppedChars, I As Int16
        Dim fileLen As Int32
        Dim TempBuf(0) As Byte
        Dim blade As System.IO.StreamReader
        Dim t1 As DateTime
        Dim fwInfoMaster As System.IO.FileInfo
        Dim fwInfoSlave As System.IO.FileInfo

        Dim aReturnVal As Boolean = False

        Dim aMsgForm As New MsgBanner


        ' Set True before anything else. It is cleared at the end when gnBadConnection is -1 or the load did not complete.
        gDetectorInited = True 'let program know an init (BAD WORD) is being tried..THIS REALLY NEEDS SOME ATTENTION AND A CHANGING OF WORDS LIKE INIT NEED SCANNED AND ETC...

        Try
            ' A wait cursor is shown for the whole load. The code after InitExit2 restores the
            ' default cursor on every path, including the early GoTo exits.
            Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

            If aHiSpd Then
                fwInfoMaster = New System.IO.FileInfo(gstrAppPath & "\" & "UNIMA300.S19")
                fwInfoSlave = New System.IO.FileInfo(gstrAppPath & "\" & "UNISL300.S19")

                ' Both files of the chosen pair must exist before anything is sent to the device,
                ' and a missing one returns False at once. The GoTo leaves the Try, so the Finally
                ' still closes the banner.
                If Not fwInfoMaster.Exists Then
                    MsgBox("Init failed: file UniMa300.S19 not found.", MsgBoxStyle.OKOnly + MsgBoxStyle.Critical, "UniSpec")
                    GoTo InitExit2
                ElseIf Not fwInfoSlave.Exists Then
                    MsgBox("Init failed: file UniSl300.S19 not found.", MsgBoxStyle.OKOnly + MsgBoxStyle.Critical, "UniSpec")
                    GoTo InitExit2
                End If
            Else
                fwInfoMaster = New System.IO.FileInfo(gstrAppPath & "\" & "UNIMASTR.S19")
                fwInfoSlave = New System.IO.FileInfo(gstrAppPath & "\" & "UNISLAVE.S19")

                If Not fwInfoMaster.Exists Then
                    MsgBox("Init failed: file UniMastr.S19 not found.", MsgBoxStyle.OKOnly + MsgBoxStyle.Critical, "UniSpec")
                    GoTo InitExit2
                ElseIf Not fwInfoSlave.Exists Then
                    MsgBox("Init failed: file UniSlave.S19 not found.", MsgBoxStyle.OKOnly + MsgBoxStyle.Critical, "UniSpec")
                    GoTo InitExit2
                End If
            End If

            aMsgForm.lblMsgBanner1.Text = "Rebooting detector channels..."
            aMsgForm.lblMsgBanner2.Text = ""
            aMsgForm.lblMsgBanner3.Text = ""
            aMsgForm.Show()
            aMsgForm.Refresh()

            System.Threading.Thread.Sleep(100)
            ' Pulses the reset line and blocks for about 4 s (see ResetDetectors). The port is
            ' then rebuilt.
            ResetDetectors()
            gnBadConnection = 0
            aMsgForm.lblMsgBanner1.Text = "Resetting COM2:..."
            aMsgForm.Refresh()
            ' The port is rebuilt at 9600, the rate at which the attention sequence below is sent.
            SetDefCommParams(gnPort, OpenNETCF.IO.Serial.BaudRates.CBR_9600)


            'Now check to make sure serial port is alive and open.
            droppedChars = 0
            ' Always runs exactly ten passes, reopening the port whenever it is found closed. The
            ' test after the loop fails only if the port is still closed after the tenth pass.
            Do
                If Not SerialPort.IsOpen Then
                    SerialPort.Open()
                End If
                System.Threading.Thread.Sleep(1)
                droppedChars = CShort(droppedChars + 1)
            Loop Until droppedChars > 9

            If (droppedChars > 9) And Not SerialPort.IsOpen Then
                Dim strTemp2 As String = "Failed to open serial port."
                MsgBox(strTemp2, MsgBoxStyle.OKOnly + MsgBoxStyle.Critical, "UniSpec")
                DebugLogWriteLine("InitSpect: " & strTemp2, ETrace.eBreif)
                GoTo InitExit2
            End If

            ' Files over 10000 bytes get a longer-wait message. The size changes only the banner
            ' text.
            If fwInfoMaster.Length > 10000 Then
                aMsgForm.lblMsgBanner2.Text = "Downloading program to channel A...this may take 3-4 minutes"
            Else
                aMsgForm.lblMsgBanner2.Text = "Downloading program to channel A..."
            End If
            aMsgForm.Refresh()

            System.Threading.Thread.Sleep(100)

            CAL_Clear()
            DebugLogWriteLine("Init: Sending Attn cmd.", ETrace.eVerbose)
            'Turn off the UniSpec beacon 
            TempBuf(0) = &H1B
            SerialPort.Output = TempBuf
            TempBuf(0) = CByte(Asc("R"))
            SerialPort.Output = TempBuf
            TempBuf(0) = &HFF
            SerialPort.Output = TempBuf
            TempBuf(0) = &H1B
            SerialPort.Output = TempBuf
            TempBuf(0) = CByte(Asc("R"))
            SerialPort.Output = TempBuf

            'First send the M server code then the S code to upload the demand paging code for A and B
            'The M code should take about 12 seconds.
            'Changed from CAL_WaitFor(CByte(Asc("1"))
            'Dec 8,2006.

            t1 = DateTime.Now
            ' Channel A must answer the attention sequence with '1' within 5 s. Otherwise it is
            ' marked bad and its load is skipped, but the code still goes on to channel B.
            If Not CAL_WaitFor(CByte(Asc("1")), 5000) Then
                DebugLogWriteLine("Init: timeout to Attn cmd.", ETrace.eBreif)
                gnBadConnection = -1
            Else
                DebugLogWriteLine("Init: Found 01.01 -- setting UniSpec to 115.2.", ETrace.eVerbose)
                System.Threading.Thread.Sleep(1000)
                CAL_Clear()

                'The UniSpec is sending data at 9600 baud default. Instead of messing with UNHEXTONNI file 
                'to get the 19200 code just send the code to set the serial port to 19200

                TempBuf(0) = 27
                ' ReadBytes sends ESC 'B' '2' and then reopens the local port at 19200. This path
                ' sends ESC 'B' '1' and reopens it at 115200.
                SerialPort.Output = TempBuf
                System.Threading.Thread.Sleep(1)
                TempBuf(0) = CByte(Asc("B"))
                SerialPort.Output = TempBuf
                System.Threading.Thread.Sleep(1)
                TempBuf(0) = CByte(Asc("1"))
                SerialPort.Output = TempBuf
                System.Threading.Thread.Sleep(1)

                SerialPort.Close()
                System.Threading.Thread.Sleep(1)
                SerialPort.Settings.BaudRate = OpenNETCF.IO.Serial.BaudRates.CBR_115200
                DebugLogWriteLine("Init: setting serial port to 115.2.", ETrace.eVerbose)

                SerialPort.Open()
                System.Threading.Thread.Sleep(1)

                CAL_Clear()

                DebugLogWriteLine("Init: start fw xfer.", ETrace.eVerbose)

                'Now start going through master s19 file
                Try
                    ' The file opened here is the one whose existence was checked at the top.
                    If aHiSpd Then
                        blade = New System.IO.StreamReader(gstrAppPath & "\" & "UNIMA300.S19", System.Text.Encoding.GetEncoding(1252))
                    Else
                        blade = New System.IO.StreamReader(gstrAppPath & "\" & "UNIMASTR.S19", System.Text.Encoding.GetEncoding(1252))
                    End If

                    'Send the prep to load cmd
                    TempBuf(0) = 27
                    SerialPort.Output = TempBuf
                    TempBuf(0) = CByte(Asc("L"))
                    SerialPort.Output = TempBuf


                    'Send the master S19
                    aMsgForm.pbrMsgBanner.Maximum = CInt(fwInfoMaster.Length)
                    aMsgForm.pbrMsgBanner.Value = 0
                    Do
                        Dim strTemp, CurrCharac, strMsg As String
                        ' ReadLine returns Nothing at end of file. Len(Nothing) is 0, so no
                        ' character is sent for it, and the check after the inner loop ends the
                        ' load.
                        strTemp = blade.ReadLine

                        fileLen = Len(strTemp)
                        'Sends the characters one by one
                        For I = 1 To fileLen
                            ' The banner is redrawn after every character, which keeps the bar
                            ' current but adds drawing work to each byte sent.
                            aMsgForm.pbrMsgBanner.Value += 1
                            aMsgForm.Refresh()
                            CurrCharac = Mid(strTemp, I, 1)
                            TempBuf(0) = CByte(Asc(RTrim(CurrCharac)))
                            SerialPort.Output = TempBuf
                            ' Each character waits up to 250 ms for its echo, half the 500 ms used
                            ' in ReadBytes, and a miss is only logged. A device that never echoes
                            ' therefore costs 250 ms per character: about 2500 s for a
                            ' 10000-character file.
                            If Not CAL_WaitFor(TempBuf(0), 250) Then
                                strMsg = String.Format("Init: target={0} not echoed..continuing.............", Chr(TempBuf(0)))
                                DebugLogWriteLine(strMsg, ETrace.eBreif)
                            End If

                            'Clear the receive buffer. This is possible because all the
                            'data from the PC is echoed back to the terminal
                            CAL_Clear()
                        Next
                        ' The load stops after the line equal to this literal, or at the end of the file.
                        If IsNothing(strTemp) OrElse strTemp = "S804000000FB" Then Exit Do
                    Loop
                Catch ex As Exception
                    ' Any read or send failure while streaming marks the connection bad. The
                    ' Finally closes the reader either way.
                    Dim strMsg As String
                    strMsg = String.Format("Init: error sending master S19={0}", Err.Description)
                    DebugLogWriteLine(strMsg, ETrace.eBreif)
                    gnBadConnection = -1
                Finally
                    If Not IsNothing(blade) Then
                        blade.Close()
                    End If
                End Try

                System.Threading.Thread.Sleep(50)
                ' Jump, start and the parameter send for channel A happen only if nothing has
                ' failed so far.
                If gnBadConnection = 0 Then
                    DebugLogWriteLine("Init: sending J cmd.", ETrace.eVerbose)
                    TempBuf(0) = &H1B  'EXIT LOAD COMMAND
                    SerialPort.Output = TempBuf
                    TempBuf(0) = CByte(Asc("J"))  'JUMP TO THE USER AREA
                    SerialPort.Output = TempBuf
                    If gSerialStatus = ESerialRspStatus.eError Then
                        DebugLogWriteLine("Init: event setting bad connection flag'", ETrace.eBreif)
                        gnBadConnection = -1
                    Else
                        If Not CAL_WaitFor(CByte(Asc(")")), 2000) Then
                            DebugLogWriteLine("Init: timeout to Jump cmd.", ETrace.eBreif)
                            gnBadConnection = -1
                            DebugLogWriteLine("Init: attempting to start anyway.", ETrace.eBreif)
                            TempBuf(0) = CByte(Asc("S"))
                            SerialPort.Output = TempBuf
                        Else
                            DebugLogWriteLine("Init: sending S cmd.", ETrace.eVerbose)
                            TempBuf(0) = CByte(Asc("S"))
                            SerialPort.Output = TempBuf
                        End If
                        System.Threading.Thread.Sleep(500) 'gives android time to boot NO CODE IN PLACE YET
                        ' Sends the requested settings to channel A.
                        SendScanParameters(aIT, aSPA, aIntensity, aScanNun, aInterval, aRA)
                    End If

                End If
            End If

            ' The 'Y' and ESC 'B' '1' that follow are sent at 9600, so the port is set back to
            ' that rate first.
            With SerialPort
                If .IsOpen Then
                    .Close()
                    System.Threading.Thread.Sleep(10)
                End If
                .Settings.BaudRate = OpenNETCF.IO.Serial.BaudRates.CBR_9600
                .Open()
                System.Threading.Thread.Sleep(10)
            End With

            ' Now Channel B
            If fwInfoSlave.Length > 10000 Then
                aMsgForm.lblMsgBanner3.Text = "Downloading program to channel B...this may take 3-4 minutes"
            Else
                aMsgForm.lblMsgBanner3.Text = "Downloading program to channel B..."
            End If
            aMsgForm.Refresh()

            System.Threading.Thread.Sleep(100)

            ' 'Y' selects channel B. Unlike channel A, no reply is awaited before the rate is
            ' changed.
            TempBuf(0) = CByte(Asc("Y"))  'go to Channel B
            SerialPort.Output = TempBuf
            DebugLogWriteLine("Init: Slave -- setting UniSpec to 115.2.", ETrace.eVerbose)
            System.Threading.Thread.Sleep(1000)
            CAL_Clear()

            'The UniSpec is sending data at 9600 baud default. Instead of messing with UNHEXTONNI file 
            'to get the 19200 code just send the code to set the serial port to 19200
            TempBuf(0) = 27
            SerialPort.Output = TempBuf
            System.Threading.Thread.Sleep(1)
            TempBuf(0) = CByte(Asc("B"))
            SerialPort.Output = TempBuf
            System.Threading.Thread.Sleep(1)
            TempBuf(0) = CByte(Asc("1"))
            SerialPort.Output = TempBuf
            System.Threading.Thread.Sleep(1)

            SerialPort.Close()
            System.Threading.Thread.Sleep(1)
            SerialPort.Settings.BaudRate = OpenNETCF.IO.Serial.BaudRates.CBR_115200
            DebugLogWriteLine("Init: setting serial port to 115.2.", ETrace.eVerbose)

            SerialPort.Open()
            System.Threading.Thread.Sleep(1)

            'Send the prep for load cmd
            TempBuf(0) = CByte(Asc("Y"))  'go to Channel B
            ' 'Y' is sent again at the new rate before the load command.
            SerialPort.Output = TempBuf
            CAL_Clear()

            DebugLogWriteLine("Init: start fw xfer for slave.", ETrace.eVerbose)

            'Now start going through slave s19 file
            Try
                If aHiSpd Then
                    blade = New System.IO.StreamReader(gstrAppPath & "\" & "UNISL300.S19", System.Text.Encoding.GetEncoding(1252))
                Else
                    blade = New System.IO.StreamReader(gstrAppPath & "\" & "UNISLAVE.S19", System.Text.Encoding.GetEncoding(1252))
                End If

                'Send the prep to load cmd
                TempBuf(0) = 27
                SerialPort.Output = TempBuf
                TempBuf(0) = CByte(Asc("L"))
                SerialPort.Output = TempBuf

                'Send the slave S19
                aMsgForm.pbrMsgBanner.Maximum = CInt(fwInfoSlave.Length)
                aMsgForm.pbrMsgBanner.Value = 0
                Do
                    Dim strTemp, CurrCharac, strMsg As String
                    strTemp = blade.ReadLine
                    fileLen = Len(strTemp)
                    'Sends the characters one by one
                    For I = 1 To fileLen
                        aMsgForm.pbrMsgBanner.Value += 1
                        aMsgForm.Refresh()
                        CurrCharac = Mid(strTemp, I, 1)
                        TempBuf(0) = CByte(Asc(RTrim(CurrCharac)))
                        SerialPort.Output = TempBuf
                        If Not CAL_WaitFor(TempBuf(0), 250) Then
                            strMsg = String.Format("Init: target={0} not echoed..continuing.............", Chr(TempBuf(0)))
                            DebugLogWriteLine(strMsg, ETrace.eBreif)
                        End If

                        'Clear the receive buffer. This is possible because all the
                        'data from the PC is echoed back to the terminal
                        CAL_Clear()
                    Next
                    ' Same end condition as the channel A load: the terminating record or end of
                    ' file.
                    If IsNothing(strTemp) OrElse strTemp = "S804000000FB" Then Exit Do

                Loop
            Catch ex2 As Exception
                Dim strMsg As String
                strMsg = String.Format("Init: error sending slave S19={0}", Err.Description)
                DebugLogWriteLine(strMsg, ETrace.eBreif)
                gnBadConnection = -1
            Finally
                If Not IsNothing(blade) Then
                    blade.Close()
                End If
            End Try

            System.Threading.Thread.Sleep(50)
            ' Channel B's jump depends on gnBadConnection as a whole. A failure on channel A
            ' therefore also skips it, and the function returns False even if channel B's file was
            ' sent.
            If gnBadConnection = 0 Then
                DebugLogWriteLine("Init: sending J cmd.", ETrace.eVerbose)
                TempBuf(0) = &H1B  'EXIT LOAD COMMAND
                SerialPort.Output = TempBuf
                TempBuf(0) = CByte(Asc("J"))  'JUMP TO THE USER AREA
                SerialPort.Output = TempBuf
                If gSerialStatus = ESerialRspStatus.eError Then
                    DebugLogWriteLine("Init: event setting bad connection flag'", ETrace.eBreif)
                    gnBadConnection = -1
                Else
                    If Not CAL_WaitFor(CByte(Asc(")")), 2000) Then
                        DebugLogWriteLine("Init: timeout to Jump cmd.", ETrace.eBreif)
                        gnBadConnection = -1
                        DebugLogWriteLine("Init: attempting to start anyway.", ETrace.eBreif)
                        TempBuf(0) = CByte(Asc("S"))
                        SerialPort.Output = TempBuf
                    Else
                        DebugLogWriteLine("Init: sending S cmd.", ETrace.eVerbose)
                        TempBuf(0) = CByte(Asc("S"))
                        SerialPort.Output = TempBuf
                    End If

                    ' Sends the requested settings to channel B.
                    SendScanParameters(aIT, aSPA, aIntensity, aScanNun, aInterval, aRA)
                    ' 'Z' is sent only after both channels were started, and aReturnVal becomes
                    ' True only here.
                    TempBuf(0) = CByte(Asc("Z"))
                    SerialPort.Output = TempBuf
                    aReturnVal = True
                End If
            End If

        Catch commEx As OpenNETCF.IO.Serial.CommPortException
            Dim strMsg As String
            strMsg = String.Format("Init: OpenNETCF err={0}", commEx.Message)
            DebugLogWriteLine(strMsg, ETrace.eBreif)
            gnBadConnection = -1
        Catch ex As Exception
            Dim strMsg As String
            strMsg = String.Format("Init: err={0}", ex.Message)
            DebugLogWriteLine(strMsg, ETrace.eBreif)
            gnBadConnection = -1
        Finally
            ' The banner is hidden and closed on every path out of the Try.
            aMsgForm.Hide()
            aMsgForm.Close()
        End Try

InitExit2:
        ' Either sign of failure clears gDetectorInited. The next NextScan, DarkScan,
        ' SetRequestedScanParams or DoAutoIntegrationTime call then runs the whole load again.
        If gnBadConnection = -1 OrElse Not aReturnVal Then
            gDetectorInited = False  'Command the system to try init again
            aReturnVal = False
        End If
        Cursor.Current = System.Windows.Forms.Cursors.Default

        Return aReturnVal

    End Function

    ''' <summary>
    ''' Acquires one scan into the buffer at gCurrentScanBufferID. It loads the device first if
    ''' needed, reads the block stream with CAL_AckScanX into that ScanObject's raw bytes, and on
    ''' success has the object rebuild itself from the buffer with the current integration time and
    ''' averaging count. It returns whether the scan was accepted and never changes
    ''' gCurrentScanBufferID.
    ''' </summary>
    Public Function NextScan() As Boolean

        Dim i As ScansData.ScanObject
        Dim scanaccepted As Boolean = False


        Dim LSC As ArrayList
        Dim buf() As Byte


        'Keep a local version of ListOfScans for access to the ArrayList
        LSC = gScanData.GetScansAL

        If (gBeepOn) Then
            gSoundPlayer.Play()
        End If

        ' Initialize the detector if necessary
        If Not gDetectorInited Then
            ' A load started here sends intensity 0 rather than gIntensity. If it fails, autoscan
            ' stops and the function returns False without trying a scan.
            scanaccepted = InitSpectrometer(CShort(gIntegTime), gNumToAverage, CShort(0), 0, 10, 1, False)
            If Not scanaccepted Then
                ' Stop autoscanning and give message to user
                If gAutoScanningOn Then
                    AutoScanOff()
                End If
                MsgBox("Detector initialization FAILED! Scanning aborted.", MsgBoxStyle.OKOnly + MsgBoxStyle.Critical, "UniSpec")
                Return scanaccepted
            End If
        End If

        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

        ' An out-of-range buffer index is only logged, and the function returns False.
        If gCurrentScanBufferID < LSC.Count Then
            'grab a pointer to the current scan
            i = CType(LSC(gCurrentScanBufferID), ScansData.ScanObject)

            'make a pointer to the raw bytes array for use with acqact
            buf = i.m_RawBytes

            DebugLogWriteLineTS("NexScan: start buf=" & CStr(gCurrentScanBufferID), ETrace.eBreif)

            ' gScanTimeoutMs is the wait allowed for each 66-byte block, because CAL_AckScanX
            ' renews it after every block.
            scanaccepted = CAL_AckScanX(buf, gScanTimeoutMs)

            DebugLogWriteLineTS("NexScan: end   buf=" & CStr(gCurrentScanBufferID), ETrace.eBreif)

            If scanaccepted Then

                ' The buffer is stamped with the current time string and the settings in force
                ' when it was read.
                i.UpdateFromBuffer(gCurrentScanBufferID, CStr(Now), CShort(gIntegTime), gNumToAverage)

                LSC(gCurrentScanBufferID) = i
                ' Set only on success, so a failed scan leaves the refresh flag as it was.
                gRefreshIndices = True

            End If
        Else
            DebugLogWriteLine("NexScan: BufferID=" & CStr(gCurrentScanBufferID) & " greater than allocation!", ETrace.eBreif)
        End If

        If gBeepOn Then
            gSoundPlayer.Play()
        End If

        Cursor.Current = System.Windows.Forms.Cursors.Default

        Return scanaccepted
    End Function

    ''' <summary>
    ''' Takes a dark reference scan into buffer 0, which this routine always uses as the dark slot.
    ''' It copies the scan into the dark arrays and turns dark correction on, with -1 as the on
    ''' value here just as gnBadConnection uses -1. It then optionally autosaves the scan, makes
    ''' buffer 0 the only visible buffer, shows the chart tab and checks the battery voltage.
    ''' </summary>
    Public Sub DarkScan()
        Dim i As ScansData.ScanObject
        Dim y As Int32
        Dim buf() As Byte
        Dim LSC As ArrayList
        Dim saveOK As Boolean = False

        Dim scanaccepted As Boolean

        LSC = gScanData.GetScansAL

        scanaccepted = False

        If (gBeepOn) Then
            gSoundPlayer.Play()
        End If

        ' Initialize the detector if necessary
        If Not gDetectorInited Then
            scanaccepted = InitSpectrometer(CShort(gIntegTime), gNumToAverage, CShort(0), 0, 10, 1, False)

            If Not scanaccepted Then
                gMainForm.sbMain.Text = "Dark Scan detector initialization failed!"
                MsgBox("Dark Scan detector initialization failed! Try power cycling UniSpec.", MsgBoxStyle.OKOnly + MsgBoxStyle.Critical, "UniSpec")
                GoTo DoneDS
            End If
        End If

        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

        ' Buffer 0 must already exist in the scan list.
        i = CType(LSC(0), ScansData.ScanObject)
        buf = i.m_RawBytes
        scanaccepted = CAL_AckScanX(buf, gScanTimeoutMs)

        If (gBeepOn) Then
            gSoundPlayer.Play()
        End If
        If scanaccepted Then

            i.UpdateFromBuffer(0, CStr(Now), CShort(gIntegTime), gNumToAverage)

            LSC(0) = i

            ' The dark arrays are filled only after the buffer was rebuilt from the new raw bytes.
            i.CopyToDarkArrays()

            gDarkCorrectionOn = -1

            gRefreshIndices = True  'Insure charting and tab-grid are updated with scan


            'First and only: AutosaveScans
            If (gAutoSaveOn) Then   'Automatically saves a dark spectra for each full time Unispec is powered on
                gnSPCNum = 0
                ' On success the buffer records gAutoSaveFilePath, grid column 4 shows
                ' gstrNameOnly, and gAutoSaveIndex counts the save.
                saveOK = FILEUTIL.SaveBufToFile(0, i, True) 'i is the scan object
                If saveOK Then
                    i.mypFileName = gAutoSaveFilePath
                    LSC(0) = i
                    gMainForm.dgScanBuffers(0, 4) = gstrNameOnly
                    gAutoSaveIndex = CShort(gAutoSaveIndex + 1)
                Else
                    gMainForm.dgScanBuffers(0, 4) = ""
                    ' A save failure stops autoscan before its message box. Outside autoscan it
                    ' shows a message of its own.
                    If gAutoScanningOn Then
                        AutoScanOff()
                        MsgBox("AutoScan stopped due to error saving file for buffer ID=0  May be out of room in directory.", MsgBoxStyle.OKOnly + MsgBoxStyle.Critical, "UniSpec")
                    Else
                        MsgBox("Error saving file for scan. May be out of room in directory.", MsgBoxStyle.OKOnly + MsgBoxStyle.Critical, "UniSpec")
                    End If
                End If
            Else
                i.mypFileName = ""
                LSC(0) = i
                gMainForm.dgScanBuffers(0, 4) = ""
            End If


            gMainForm.dgScanBuffers(0, 2) = "Yes"

            ' Column 2 holds the "Yes"/"No" visibility flag. Every other buffer that was shown is
            ' hidden, so the dark scan is the only one on the chart.
            For y = 1 To LSC.Count - 1
                If gMainForm.dgScanBuffers(y, 2) = "Yes" Then gMainForm.dgScanBuffers(y, 2) = "No"
            Next y

            gMainForm.tcMain.SelectedIndex = 1

            gMainForm.pbScanChart.Refresh()

            ' Battery check on the scan's reported voltage. Under 6.2 V always updates the status
            ' bar, but the message box appears only while gLowBatCount is below 2 and never during
            ' autoscan.
            If CDbl(i.mypBattery) < 6.2 Then
                gMainForm.sbMain.Text = "Battery voltage below 6.2v. Recharging needed soon."
                If (gLowBatCount < 2) And (Not gAutoScanningOn) Then
                    MsgBox("Battery voltage below 6.2v. Recharging needed soon.", MsgBoxStyle.OKOnly + MsgBoxStyle.Information, "Unispec")
                    gLowBatCount = CShort(gLowBatCount + 1)
                End If
            End If
        Else
            gMainForm.sbMain.Text = "Dark Scan failed!"
            DebugLogWriteLineTS("*** dark scan failed, suggest user restart ***", ETrace.eBreif)
            gswDebugLog.Flush()
            MsgBox("Please save unsaved scan buffers then restart Unispec application.", MsgBoxStyle.OKOnly + MsgBoxStyle.Critical, "UniSpec")
        End If

        Cursor.Current = System.Windows.Forms.Cursors.Default

DoneDS:

    End Sub

    ''' <summary>
    ''' Handles one press of the scan action, or one call from autoscan. With aInteractive and
    ''' gScanButtonTogglesAuto both set, it only toggles autoscan. Otherwise it moves to the next
    ''' buffer, pulses the output trigger if configured and optionally runs auto integration again.
    ''' It then takes the scan through NextScan and autosaves, updates visibility and checks the
    ''' battery.
    ''' </summary>
    Public Sub DoScanProfile(ByVal aInteractive As Boolean)
        Dim maxpindex As Int32
        Dim selcounter As Int32
        Dim i As ScansData.ScanObject
        Dim y As Int32


        Dim LSC As ArrayList

        maxpindex = -1
        LSC = gScanData.GetScansAL

        Dim saveOK As Boolean = False

        'Handle toggle button click
        If aInteractive AndAlso gScanButtonTogglesAuto Then
            ' In toggle mode no scan is taken and the buffer index does not move.
            If gAutoScanningOn Then
                AutoScanOff()
            Else
                AutoScanOn()
            End If
            Exit Sub
        End If

        'Keep a local version of ListOfScans for access to the ArrayList

        gCurrentScanBufferID = CShort(gCurrentScanBufferID + 1)

        ' When the list is full, autoscan stops and the index is stepped back. It then stays at
        ' the last buffer, so every later call lands here again.
        If gCurrentScanBufferID >= LSC.Count Then  'This is how it was after work-around for out of room type bug which had no known ultimate solution.
            gMainForm.sbMain.Text = ""
            If (gAutoScanningOn) Then
                AutoScanOff()
            End If

            gMainForm.sbMain.Text += " No room for next scan. Please erase buffers."
            gCurrentScanBufferID = CShort(gCurrentScanBufferID - 1)

        Else
            'First check the Trigger Setting & act accordingly
            Select Case gOutTriggerMode
                Case EOutTrigger.eNone
                    'Do nothing
                Case EOutTrigger.eHighPulseScan
                    'Determine current level and pulse low if currently high
                    If gOutTriggerLevel = 1 Then
                        ' A pulse goes opposite to the recorded level, so the level is first
                        ' forced low to make this pulse go high. eLowPulseScan forces the level
                        ' high to get a low-going pulse.
                        SetOutputTrigger(False)
                    End If
                    ' This call blocks for gOutTriggerPulseWidthMs while the pulse is held.
                    PulseOutputTrigger(gOutTriggerPulseWidthMs)
                Case EOutTrigger.eLowPulseScan
                    'Determine current level and pulse low if currently high
                    If gOutTriggerLevel = 0 Then
                        SetOutputTrigger(True)
                    End If
                    PulseOutputTrigger(gOutTriggerPulseWidthMs)
            End Select
            ' With gDoITOnScan set, integration time is recalculated before every scan. If that
            ' fails, autoscan stops if it is running and no scan is taken, but the buffer index
            ' has already advanced.
            If gDoITOnScan AndAlso Not DoAutoIntegrationTime() Then
                If gAutoScanningOn Then
                    AutoScanOff()
                End If


            ElseIf NextScan() Then   'Acquire the next scan
                i = CType(LSC.Item(gCurrentScanBufferID), ScansData.ScanObject)

                If (gAutoSaveOn) Then
                    'First and only: AutosaveScans
                    gnSPCNum = 0
                    saveOK = FILEUTIL.SaveBufToFile(gCurrentScanBufferID, i, True)
                    If saveOK Then
                        i.mypFileName = gAutoSaveFilePath
                        LSC.Item(gCurrentScanBufferID) = i
                        gMainForm.dgScanBuffers(gCurrentScanBufferID, 4) = gstrNameOnly
                        gAutoSaveIndex = CShort(gAutoSaveIndex + 1)
                    Else
                        gMainForm.dgScanBuffers(gCurrentScanBufferID, 4) = ""
                        ' Unlike DarkScan, a save failure here shows a message box only during
                        ' autoscan.
                        If gAutoScanningOn Then
                            AutoScanOff()
                            MsgBox("AutoScan stopped due to error saving file for buffer ID=" & CStr(gCurrentScanBufferID), MsgBoxStyle.OKOnly + MsgBoxStyle.Critical, "UniSpec")
                        End If
                    End If
                Else
                    i.mypFileName = ""
                    LSC.Item(gCurrentScanBufferID) = i
                    gMainForm.dgScanBuffers(gCurrentScanBufferID, 4) = ""
                End If
                'Added code that handles one single buffer visible when overlay is not on  Jan 10,2006
                If gVisualizeScan Then
                    gMainForm.dgScanBuffers(gCurrentScanBufferID, 2) = "Yes"
                    For y = 0 To LSC.Count - 1
                        ' With overlay off, only the newest buffer stays visible.
                        If gDoNotOverlay Then  'Can get here by either autoscanning or by non autoscanning case where overlay is off.
                            If ((y <> gCurrentScanBufferID) And (gMainForm.dgScanBuffers(y, 2) = "Yes")) Then gMainForm.dgScanBuffers(y, 2) = "No"  'Kill buffers that aren't the most recently acquired.
                        ElseIf (gMainForm.dgScanBuffers(y, 2) = "Yes") Then
                            'if already 8 spectra on graph and 9th is being requested then take spectra off visibility
                            selcounter = selcounter + 1
                            ' maxpindex is the first visible buffer in index order, and it is the
                            ' one hidden once more than 8 buffers are visible. Example: with
                            ' buffers 0 to 8 all visible, the count reaches 9 at index 8, so
                            ' buffer 0 is hidden.
                            If maxpindex = -1 Then   'Jan 24,2006
                                maxpindex = y
                            End If
                            If selcounter > 8 Then
                                gMainForm.dgScanBuffers(maxpindex, 2) = "No"
                                Exit For
                            End If
                        End If
                    Next y
                    gMainForm.pbScanChart.Refresh()
                    gMainForm.tcMain.SelectedIndex = 1  'Show the charting tab
                End If

                If CDbl(i.mypBattery) < 6.2 Then
                    gMainForm.sbMain.Text = "Battery voltage below 6.2v. Recharging needed soon."
                    If (gLowBatCount < 2) And (Not gAutoScanningOn) Then
                        MsgBox("Battery voltage below 6.2v. Recharging needed soon.", MsgBoxStyle.OKOnly + MsgBoxStyle.Information, "Unispec")
                        gLowBatCount = CShort(gLowBatCount + 1)
                    End If
                End If
            Else  'scan was aborted midstream.

                gMainForm.sbMain.Text = ""

                ' A failed scan leaves autoscan running. Only the status bar and the log record
                ' it.
                gMainForm.sbMain.Text = "SCAN FAILED for buffer ID=" & CStr(gCurrentScanBufferID)
                DebugLogWriteLineTS("DoScanProfile: scan failed, attempting to continue", ETrace.eBreif)
                gswDebugLog.Flush()

            End If

        End If

    End Sub

    ''' <summary>
    ''' Drives the reset line through the GPI5: device. It writes 0, holds for a second, writes 1,
    ''' closes the handle and waits another 3 s, so the call blocks for about 4 s in all. Exceptions
    ''' are shown in a message box and not passed on, so InitSpectrometer continues either way.
    ''' </summary>
    Private Sub ResetDetectors()

        Dim bytesWritten As Int32

        Try
            Dim gpihandle As IntPtr
            Dim TempByte As Byte

            gpihandle = Bitsy.CreateFile("GPI5:", &HC0000000, 0, 0, 3, 0, 0)
            TempByte = 0
            Bitsy.WriteFile(gpihandle, TempByte, 1, bytesWritten, 0)
            System.Threading.Thread.Sleep(1000)    ' MUST NOT BE LESS THAN 1000 TO PROGRAM UNISPEC CHANNEL B (SERIAL PORT PROBABLY NOT WARMED UP WHEN CHANNEL A RUNS)
            TempByte = CByte(1)
            Bitsy.WriteFile(gpihandle, TempByte, 1, bytesWritten, 0)

            Bitsy.CloseHandle(gpihandle)
            System.Threading.Thread.Sleep(3000)
        Catch ex As Exception
            MsgBox("Error reseting UniSpec detectors: " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the trigger output through the device link: byte 8 for high and 4 for low. The level is
    ''' stored in gOutTriggerLevel, which PulseOutputTrigger and DoScanProfile read. The level is
    ''' stored before the write, so it changes even if the write throws.
    ''' </summary>
    Public Sub SetOutputTrigger(ByVal aHigh As Boolean)
        Dim temp(0) As Byte

        Try
            If aHigh Then
                temp(0) = 8
                gOutTriggerLevel = &H1
            Else
                temp(0) = 4
                gOutTriggerLevel = &H0
            End If
            SerialPort.Output = temp

        Catch commEx As OpenNETCF.IO.Serial.CommPortException
            Dim strMsg As String
            strMsg = String.Format("SetOutputTrigger: OpenNETCF err={0}", commEx.Message)
            DebugLogWriteLine(strMsg, ETrace.eBreif)
        Catch ex As Exception
            Dim strMsg As String
            strMsg = String.Format("SetOutputTrigger: err={0}", ex.Message)
            DebugLogWriteLine(strMsg, ETrace.eBreif)
        Finally
        End Try

    End Sub

    ''' <summary>
    ''' Pulses the trigger away from the stored level for aDurationMs and back again, blocking the
    ''' caller that long. gOutTriggerLevel is not changed. Example: level 0 and 5 ms send 8, sleep 5
    ''' ms, then send 4.
    ''' </summary>
    Public Sub PulseOutputTrigger(ByVal aDurationMs As Int32)
        Dim temp(0) As Byte

        Try
            If gOutTriggerLevel = 1 Then
                temp(0) = 4
                SerialPort.Output = temp
                System.Threading.Thread.Sleep(aDurationMs)
                temp(0) = 8
                SerialPort.Output = temp
            Else
                temp(0) = 8
                SerialPort.Output = temp
                System.Threading.Thread.Sleep(aDurationMs)
                temp(0) = 4
                SerialPort.Output = temp
            End If

        Catch commEx As OpenNETCF.IO.Serial.CommPortException
            Dim strMsg As String
            strMsg = String.Format("PulseOutputTrigger: OpenNETCF err={0}", commEx.Message)
            DebugLogWriteLine(strMsg, ETrace.eBreif)
        Catch ex As Exception
            Dim strMsg As String
            strMsg = String.Format("PulseOutputTrigger: err={0}", ex.Message)
            DebugLogWriteLine(strMsg, ETrace.eBreif)
        Finally
        End Try

    End Sub

    'Search a few integration times and then set the best one based on linear algorithm
    'Expects a normalized scan. Algorithm will attempt to get the max count for the first
    'pixel to be a starting percentage of the current ADC capacity.
    Public Function DoAutoIntegrationTime() As Boolean
        ' Chooses an integration time from one probe scan at 40 ms, one average and intensity 0.
        ' For each of the two channels (DataArray rows 10 and 20) it finds the whole-number
        ' multiple of 40 ms that would bring that channel's peak to gITLevel percent of 65535,
        ' then uses the larger multiple. It sends the result, and returns True only if the probe
        ' settings, the probe scan and the final send all succeeded.
        Dim ret As Boolean
        Dim tempscn As New ScansData.ScanObject(CStr(2000), "Data", Nothing, Nothing, CShort(0), CShort(0), CSng(0), CSng(0), CSng(0.0), CSng(0), CSng(0), CSng(0))
        Dim i As ScansData.ScanObject
        Dim refT1, yhi, ylo, itj, itiE, ITi, itjE, k As Int32
        Dim itScale As Int32

        i = tempscn

        ret = False

        'Use precise counts, had this one off by 32 counts
        refT1 = CInt(65535 * (gITLevel / 100))
        ' Example: gITLevel 80 gives refT1 = 52428. Both multipliers start at 1, and a channel
        ' whose probe is flat keeps that value.
        ITi = 1
        itj = 1
        ' Probe integration time of 40 ms. The chosen time is always a multiple of it before
        ' clamping.
        itScale = 4 * 10
        DebugLogWriteLineTS("DoAutoIntegrationTime: func started", ETrace.eVerbose)


        If gDetectorInited Then
            ret = SendScanParameters(CShort(itScale), 1, CShort(0), CShort(0), CShort(10), CShort(1))
            If Not ret Then
                gMainForm.sbMain.Text = "Setting integration to 4ms failed!"
            End If
        Else
            'This is an early call prior to data array allocation and form init
            ret = InitSpectrometer(CShort(itScale), CShort(1), CShort(0), CShort(0), CShort(10), CShort(1), False)

            If Not ret Then
                gMainForm.sbMain.Text = "Detector initialization FAILED!"
            End If
        End If

        If (ret) Then
            ' The probe goes into a temporary ScanObject, so no user buffer is overwritten.
            ret = CAL_AckScanX(i.m_RawBytes, gScanTimeoutMs)
            If Not ret Then
                gMainForm.sbMain.Text = "AutoIntegration scan failed!"
            End If
        End If


        If ret Then

            'first scale a scan to get extreme values in here
            i.CopyToSpectraArrays(20, False)
            ' yhi ends up holding the channel's smallest value and ylo its largest, and only the
            ' largest is used.
            yhi = CInt(DataArray(10, 0))
            ylo = CInt(DataArray(10, 0))
            For k = 0 To Spectra(20).NumPoints - 1
                If DataArray(10, k) < yhi Then
                    yhi = CInt(DataArray(10, k))
                End If
                If DataArray(10, k) > ylo Then
                    ylo = CInt(DataArray(10, k))
                End If
            Next k
            If (Not yhi = ylo) Then
                ' Example: a largest value of 6000 gives CInt(52428 / 6000) = CInt(8.738) = 9.
                ITi = CInt(refT1 / ylo)
            End If

            itjE = CInt(DataArray(20, 0))
            itiE = CInt(DataArray(20, 0))
            For k = 0 To Spectra(20).NumPoints - 1
                If DataArray(20, k) < itjE Then
                    itjE = CInt(DataArray(20, k))
                End If
                If DataArray(20, k) > itiE Then
                    itiE = CInt(DataArray(20, k))
                End If
            Next k
            If (Not itjE = itiE) Then
                ' Example: a largest value of 12000 gives CInt(4.369) = 4 for this channel.
                itj = CInt(refT1 / itiE)
            End If
            'Now we scale the scan to the A/D therefore keeping the signal to noise ratio
            'dependent on the noise of the detector and not the A/D
            If ITi > itj Then
                ' The larger multiple wins, so the channel with the lower peak decides, and the
                ' brighter channel may end up above the target. With 9 and 4 the time is 40 * 9 =
                ' 360 ms. AutoSetIntegration instead scales to the brighter peak.
                gIntegTime = itScale * ITi
            Else
                gIntegTime = itScale * itj
            End If

            ' Same 40..10000 range and 40000 product cap as AutoSetIntegration. gNumToAverage is
            ' only reduced when needed here, never restored to a larger value.
            If gIntegTime > 10000 Then
                gIntegTime = 10000
            End If
            If gIntegTime < 40 Then
                gIntegTime = 40
            End If
            If (gNumToAverage * gIntegTime) > 40000 Then   'We think that links are serial at 100k which is 4 times that of the UniSpec. If UniSpec serial is reset to 460k then up limit to 90,000 again.
                gNumToAverage = CShort(40000 / gIntegTime)
            End If
            'This set the true global scan parmaters by checking to see if the user
            'entered values are with in range.
            ret = SendScanParameters(CShort(gIntegTime), gNumToAverage, gIntensity, 0, 10, 1)
            If Not ret Then
                gMainForm.sbMain.Text = "Setting new integration time failed!"
            End If

        End If

        ' Any failure ends with a blocking message box. DoScanProfile then stops autoscan if it is
        ' running.
        If ret Then
            DebugLogWriteLineTS("DoAutoIntegrationTime: func completed", ETrace.eVerbose)
        Else
            DebugLogWriteLineTS("DoAutoIntTime: failed. Having user restart", ETrace.eBreif)
            gswDebugLog.Flush()
            MsgBox("Please save unsaved scan buffers, then power cycle UniSpec", MsgBoxStyle.OKOnly + MsgBoxStyle.Critical, "UniSpec")
        End If

        Return ret

    End Function

    ''' <summary>
    ''' Turns the device link into a bridge to COM1: at 115200, with bytes from either port written
    ''' straight to the other. SerialPort's queueing handler is swapped for the forwarding one, so
    ''' nothing reaches pComArrayList while the bridge is on and the CAL_* waits would time out.
    ''' Calling it again first tears down the previous external port and waits 4 s.
    ''' </summary>
    Public Sub EnablePassThru()

        Try
            If Not IsNothing(SerialPortExternal) Then
                RemoveHandler SerialPortExternal.DataReceived, AddressOf PassThru_DataReceivedExternal
                ' In VB, removing a handler that is not attached has no effect.
                RemoveHandler SerialPort.DataReceived, AddressOf PassThru_DataReceivedInternal
                If SerialPortExternal.IsOpen Then
                    SerialPortExternal.Close()
                End If
                SerialPortExternal.Dispose()
                SerialPortExternal = Nothing
                System.Threading.Thread.Sleep(4000)
            End If

            ' The port name is fixed to COM1: and does not depend on gnPort.
            SerialPortExternal = New OpenNETCF.IO.Serial.Port("COM1:")

            If Not IsNothing(SerialPortExternal) Then
                With SerialPortExternal
                    .RThreshold = 1   'Anytime there is a character in the serial port the event will fire.
                    .InputLen = 0     'Will trigger that a receive event happened
                    .SThreshold = 0   'Must be set to zero to allow for TX-empty event to be registered.
                    .Settings.BaudRate = OpenNETCF.IO.Serial.BaudRates.CBR_115200
                    .Settings.ByteSize = 8
                    .Settings.Parity = OpenNETCF.IO.Serial.Parity.none
                    .Settings.StopBits = OpenNETCF.IO.Serial.StopBits.one

                    AddHandler .DataReceived, AddressOf PassThru_DataReceivedExternal

                    .Open()
                    System.Threading.Thread.Sleep(1)
                End With

                ' From here on, device bytes are forwarded instead of queued.
                With SerialPort
                    RemoveHandler .DataReceived, AddressOf SerialPort_DataReceived
                    AddHandler .DataReceived, AddressOf PassThru_DataReceivedInternal
                End With

            Else
                Dim strMsg As String
                strMsg = "Could not create external port, may already be in use."
                DebugLogWriteLine(strMsg, ETrace.eBreif)
                MsgBox(strMsg)
            End If

        Catch commEx As OpenNETCF.IO.Serial.CommPortException
            Dim strMsg As String
            strMsg = String.Format("EnablePassThru: Serial port err={0}", commEx.Message)
            DebugLogWriteLine(strMsg, ETrace.eBreif)
        Catch ex As Exception
            Dim strMsg As String
            strMsg = String.Format("EnablePassThru: Serial port err={0}", ex.Message)
            DebugLogWriteLine(strMsg, ETrace.eBreif)
        End Try
    End Sub

    ''' <summary>
    ''' Puts the queueing handler back, then closes, disposes and clears both SerialPort and
    ''' SerialPortExternal. SerialPort is Nothing afterwards, so SetDefCommParams or
    ''' InitSpectrometer has to build it again before the next send.
    ''' </summary>
    Public Sub DisablePassThru()

        Try
            Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

            'Restore default serial port DataReceived event handler
            With SerialPort
                RemoveHandler .DataReceived, AddressOf PassThru_DataReceivedInternal
                AddHandler .DataReceived, AddressOf SerialPort_DataReceived
                .Close()
            End With

            SerialPort.Dispose()
            SerialPort = Nothing
            System.Threading.Thread.Sleep(10)

            With SerialPortExternal
                RemoveHandler .DataReceived, AddressOf PassThru_DataReceivedExternal
                .Close()
            End With

            SerialPortExternal.Dispose()
            SerialPortExternal = Nothing
            System.Threading.Thread.Sleep(10)

            Cursor.Current = System.Windows.Forms.Cursors.Default
        Catch commEx As OpenNETCF.IO.Serial.CommPortException
            Dim strMsg As String
            strMsg = String.Format("DisablePassThru: Serial port err={0}", commEx.Message)
            DebugLogWriteLine(strMsg, ETrace.eBreif)
        Catch ex As Exception
            Dim strMsg As String
            strMsg = String.Format("DisablePassThru: Serial port err={0}", ex.Message)
            DebugLogWriteLine(strMsg, ETrace.eBreif)
        End Try
    End Sub

    ''' <summary>
    ''' Forwards each chunk from the device to the external port unchanged.
    ''' </summary>
    Private Sub PassThru_DataReceivedInternal()
        Dim tempbuf() As Byte

        Try
            tempbuf = SerialPort.Input
            SerialPortExternal.Output = tempbuf
        Catch commEx As OpenNETCF.IO.Serial.CommPortException
            Dim strMsg As String
            strMsg = String.Format("{0} PassthruInternal: Serial port err={1}", Now, commEx.Message)
            DebugLogWriteLine(strMsg, ETrace.eBreif)
        Catch ex As Exception
            Dim strMsg As String
            strMsg = String.Format("PassthruInternal: err={0}", Err.Description)
            DebugLogWriteLine(strMsg, ETrace.eBreif)
        End Try
    End Sub

    ''' <summary>
    ''' Forwards each chunk from the external port to the device unchanged.
    ''' </summary>
    Private Sub PassThru_DataReceivedExternal()
        Dim tempbuf() As Byte

        Try
            tempbuf = SerialPortExternal.Input
            SerialPort.Output = tempbuf
        Catch commEx As OpenNETCF.IO.Serial.CommPortException
            Dim strMsg As String
            strMsg = String.Format("{0} PassthruExt: Serial port err={1}", Now, commEx.Message)
            DebugLogWriteLine(strMsg, ETrace.eBreif)
        Catch ex As Exception
            Dim strMsg As String
            strMsg = String.Format("PassthruExt: err={0}", Err.Description)
            DebugLogWriteLine(strMsg, ETrace.eBreif)
        End Try
    End Sub

    ''' <summary>
    ''' Polled bridge that returns only through an exception. It waits for byte 2 from the external
    ''' port and forwards it, then relays 16 blocks of 66 bytes one at a time. After each block it
    ''' waits for byte 5 from the external side and forwards it before reading the next block. This
    ''' is the same block-and-acknowledge exchange that CAL_AckScan and CAL_AckScanX carry out on
    ''' the device side.
    ''' </summary>
    Public Sub LoopingPassThru()
        Dim i, j As Int32
        Dim tempbuf() As Byte
        Dim blockBuf(65) As Byte
        Dim rxBuf() As Byte
        Dim scantime As Int32

        Try
            SerialPortExternal = New OpenNETCF.IO.Serial.Port("COM1:")

            With SerialPortExternal
                .RThreshold = 0   'Anytime there is any input to the serial port.
                .InputLen = 1  'Will trigger that a receive event happened.
                .SThreshold = 0   'Must be set to zero to allow for TX-empty event to be registered.
                .Settings.BaudRate = OpenNETCF.IO.Serial.BaudRates.CBR_115200
                .Settings.ByteSize = 8
                .Settings.Parity = OpenNETCF.IO.Serial.Parity.none
                .Settings.StopBits = OpenNETCF.IO.Serial.StopBits.one
                .Open()
                System.Threading.Thread.Sleep(1)
            End With


            ' SerialPort is switched to polled reading and its queueing handler is removed, so the
            ' CAL_* routines cannot be used while this runs.
            With SerialPort
                .RThreshold = 0
                .InputLen = 1
                RemoveHandler .DataReceived, AddressOf SerialPort_DataReceived
            End With

            While (1 <> 0)  'In essence an eternal loop that will become a passthru from the PC to the SPC
                While SerialPortExternal.InBufferCount < 1
                    System.Threading.Thread.Sleep(2)
                End While
                tempbuf = SerialPortExternal.Input
                ' Only the first byte of each read is examined, and anything other than 2 is
                ' dropped.
                If tempbuf(0) = 2 Then
                    scantime = Environment.TickCount
                    i = 0
                    SerialPort.Output = tempbuf
                    While i < 16
                        j = 0
                        ' Bytes are collected one per poll with a 2 ms sleep each time. One block
                        ' therefore takes at least 132 ms, and a full scan at least 16 * 132 =
                        ' 2112 ms of sleeping.
                        While j <> 66
                            System.Threading.Thread.Sleep(2)
                            If SerialPort.InBufferCount > 0 Then
                                rxBuf = SerialPort.Input
                                ' Each read is taken as a single byte, as set by InputLen = 1
                                ' above, so only rxBuf(0) is kept.
                                blockBuf(j) = rxBuf(0)
                                j = j + 1
                            End If
                        End While
                        SerialPortExternal.Output = blockBuf    ' Send the block of data to the PC
                        ' While waiting for the acknowledgement, bytes other than 5 from the
                        ' external side are ignored.
                        While True
                            While SerialPortExternal.InBufferCount < 1
                                System.Threading.Thread.Sleep(2)
                            End While
                            tempbuf = SerialPortExternal.Input
                            If tempbuf(0) = 5 Then
                                SerialPort.Output = tempbuf    ' Send the Ack byte to the detector
                                Exit While
                            End If
                        End While
                        i = i + 1
                    End While
                    ' Elapsed milliseconds for the whole relayed scan, measured with
                    ' Environment.TickCount.
                    DebugLogWriteLineTS("Scan took " & CStr(Environment.TickCount - scantime), ETrace.eNone)
                End If
            End While

        Catch commEx As OpenNETCF.IO.Serial.CommPortException
            Dim strMsg As String
            strMsg = String.Format("EnablePassThru: Serial port err={0}", commEx.Message)
            DebugLogWriteLine(strMsg, ETrace.eBreif)
        Catch ex As Exception
            Dim strMsg As String
            strMsg = String.Format("EnablePassThru: Serial port err={0}", ex.Message)
            DebugLogWriteLine(strMsg, ETrace.eBreif)
        End Try
    End Sub

End Module
End Namespace
