' Drives a serial-attached two-channel spectrometer: resetting it, streaming firmware text to each
' channel, sending scan parameters, requesting scans and relaying a second COM1: port for
' pass-through or GPS. Received bytes take one path: SerialPort_DataReceived appends each Input
' array to pComArrayList, and every reader (CAL_Clear, CAL_WaitFor, CAL_WaitForAny, the CAL_*Scan
' loops, SerialPort_ScanByteRx) polls it under the same Monitor lock. Globals carry state between
' steps: gSerialStatus (Pending, then Done or Error), gSerialErrors from the port error handler,
' and gDetectorInited, which makes scans run InitSpectrometer first. DoScanProfile chains
' triggers, optional auto integration, NextScan, auto-save and chart refresh into one scan step.
Option Strict Off
Option Explicit On 
Imports System.threading
Imports System.Windows.Forms
Imports System.IO
Imports Microsoft.VisualBasic
Imports OpenNETCF.IO.Serial
Imports UsDcCfv1_6.Globals.ESerialRspStatus
Imports System.Text
Imports System.Runtime.InteropServices

Namespace UsDcCfv1_6
Module ACQUIRE

    ''' <summary>
    ''' The instrument port. SetDefCommParams replaces the whole instance, DisablePassThru disposes
    ''' it and leaves it Nothing, and every baud change in this module follows the same order:
    ''' Close, set Settings.BaudRate, Open.
    ''' </summary>
    Public SerialPort As OpenNETCF.IO.Serial.Port

    ''' <summary>
    ''' Second port, opened as COM1: by EnablePassThru, EnableGPSCom and LoopingPassThru. The two
    ''' enable methods first dispose any earlier instance and wait 4 s before creating the new one.
    ''' </summary>
    Public SerialPortExternal As OpenNETCF.IO.Serial.Port
    ''' <summary>
    ''' Bins per scan in the ReadBytes protocol: SerialPort_ScanByteRx counts this many bins before
    ''' the two trailing bytes, and SerialPort_ParseDataReceived decodes exactly this many values.
    ''' It also serves as the 256 multiplier for the voltage high byte.
    ''' </summary>
    Private Const NumPts As Int32 = 256
    ''' <summary>
    ''' Queue of byte arrays in arrival order, filled by SerialPort_DataReceived and consumed by the
    ''' CAL_* helpers and SerialPort_ScanByteRx. It is also the lock object: every access in this
    ''' module is wrapped in Monitor.Enter/Exit on it, because the receive event adds arrays while
    ''' the polling loops read. The 100 is only an initial capacity.
    ''' </summary>
    Private pComArrayList As New Collections.ArrayList(100)
    Private pTransQ As New Collections.Queue(100)
    Private ADData(NumPts) As Int16
    Private ChanTags(NumPts) As Int16

    ''' <summary>
    ''' Timer1 is set to tick every 10 ms and gStampTime is reset to -1. Only the two level-auto
    ''' trigger modes act here: the output is held high (eHighLevelAuto) or low (eLowLevelAuto) for
    ''' the whole run, and AutoScanOff drives it back to the opposite level; the other modes leave
    ''' it alone.
    ''' </summary>
    Public Sub AutoScanOn()
        gMainForm.Timer1.Interval = 10
        gMainForm.Timer1.Enabled = True
        gStampTime = -1
        gAutoScanningOn = True
        gMainForm.sbMain.Text = "AutoScanning started."
        If gOutTriggerMode = EOutTrigger.eHighLevelAuto Then
            SetOutputTrigger(True)
        ElseIf gOutTriggerMode = EOutTrigger.eLowLevelAuto Then
            SetOutputTrigger(False)
        End If


    End Sub

    ''' <summary>
    ''' Stops Timer1 and clears gAutoScanningOn, which DoScanProfile, NextScan and DarkScan consult
    ''' before stopping a run or showing message boxes.
    ''' </summary>
    Public Sub AutoScanOff()
        gMainForm.Timer1.Enabled = False
        gAutoScanningOn = False
        gMainForm.sbMain.Text = "AutoScanning stopped."
        If gOutTriggerMode = EOutTrigger.eHighLevelAuto Then
            SetOutputTrigger(False)
        ElseIf gOutTriggerMode = EOutTrigger.eLowLevelAuto Then
            SetOutputTrigger(True)
        End If
    End Sub

    ''' <summary>
    ''' Copies the data row first, bounded by the source's point count, then the wavelengths and
    ''' metadata. Indexes are Int16, so point counts above 32767 would overflow the loop counter.
    ''' </summary>
    Public Sub CopySpectraType(ByRef SPCSource As Int16, ByRef SPCDest As Int16)
        Dim i As Int16
        For i = 0 To Spectra(SPCSource).NumPoints - 1
            DataArray(SPCDest, i) = DataArray(SPCSource, i)
        Next

        CopySpectraTypeExcludeData(SPCSource, SPCDest)
    End Sub

    Public Sub CopySpectraTypeExcludeData(ByRef SPCSource As Int16, ByRef SPCDest As Int16)
        Dim i As Int16

        ' Set first: the wavelength loop below is bounded by the destination's count, so it must
        ' already match the source's. The destination's DataArray row is not touched by this
        ' method.
        Spectra(SPCDest).NumPoints = Spectra(SPCSource).NumPoints

        For i = 0 To Spectra(SPCDest).NumPoints - 1
            WaveArray(SPCDest, i) = WaveArray(SPCSource, i)
        Next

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
    ''' Busy-waits Ms milliseconds against Timer, the seconds since midnight as a Single, spinning
    ''' the calling thread with no sleeps or message processing. Near 86400 a Single resolves about
    ''' 1/128 s (0.0078 s), so short delays are rounded to that step.
    ''' </summary>
    Public Sub delay(ByRef Ms As Int16)
        Dim DelayMe As Single
        Dim temp As Single
        temp = Microsoft.VisualBasic.DateAndTime.Timer
        DelayMe = temp + Ms / 1000

        ' Handles the midnight wrap: a target past the last instant of the day is moved into the
        ' next day, and the first loop spins until Timer has wrapped below 1000 before the normal
        ' wait. Example: Timer 86399.95 and Ms 80 give 86400.03, moved to 0.03; after the wrap the
        ' wait ends once Timer reaches 0.03.
        If DelayMe > 86399.94 Then
            DelayMe = DelayMe - 86400
            Do
                If Microsoft.VisualBasic.DateAndTime.Timer < 1000 Then Exit Do
            Loop While Microsoft.VisualBasic.DateAndTime.Timer > 0
        End If
        Do
        Loop While DelayMe > Microsoft.VisualBasic.DateAndTime.Timer
    End Sub

    ''' <summary>
    ''' Plays the sound three times with 80 ms busy waits between; wait is reassigned before each
    ''' call because delay takes it ByRef.
    ''' </summary>
    Public Sub ThreeBeep()
        gSoundPlayer.Play()
        Dim wait As Short
        wait = 80
        delay(wait)
        gSoundPlayer.Play()
        wait = 80
        delay(wait)
        gSoundPlayer.Play()
    End Sub

    ''' <summary>
    ''' Reads one scan through ReadBytes, then applies averaging, on/off correction and cosmic
    ''' suppression to temparray in place. Any exception is logged, ends the work and leaves temparray
    ''' as processed so far.
    ''' </summary>
    Public Sub SerialAcquisition(ByRef temparray() As Int32, ByRef CBCount As Int32, ByRef gain As Int16, ByRef gIntegTime As Int32, ByRef NumToAverage As Short)
        Dim SlopeS As Single, i As Short
        Dim deltaS As Int32
        Dim OnOff As Single
        Dim onOffcount As Short
        Dim PreviousOnOff As Short
        Dim SlopeDiffAfterP As Short
        Dim SlopeDiffP As Int32
        Dim onOffwindow As Short
        Dim errstring As String

        If gBeepOn Then
            gSoundPlayer.Play()
        End If

        gStartTickCount = Environment.TickCount

        Try
            ' ReadBytes reads neither of its arguments; the values it decodes go to the shared
            ' temparray through SerialPort_ParseDataReceived. The steps below act on the caller's
            ' array as it stands, which holds this scan only when it is that same shared array.
            ReadBytes(temparray, CBCount)

      
            ' The Double quotient is rounded to nearest, ties to even, when stored back into
            ' Int32, so 1001/2 gives 500 and 1003/2 gives 502.
            If NumToAverage > 1 Then
                For i = 0 To CBCount - 1
                    temparray(i) = temparray(i) / NumToAverage
                Next
            End If
            OnOff = 0 'initialize on off to 0
            onOffcount = 0 'initilize on/off count to 0
            onOffwindow = 0
            'find on off
            For i = 0 To CBCount / 2 - 1
                ' Only pairs whose even point lies strictly between 0 and 65535 feed the estimate
                ' and receive the correction, so zero or saturated points stay out of both.
                If temparray(2 * i) < 65535 And temparray(2 * i) > 0 Then
                    PreviousOnOff = onOffcount
                    ' onOffcount moves +1 if the even point exceeds its odd partner and another +1
                    ' if the next even point also exceeds that odd point, -1 otherwise for each. A
                    ' change of +2 or -2 means the odd sample sits below or above both even
                    ' neighbours.
                    If temparray(2 * i) > temparray(2 * i + 1) Then
                        onOffcount = onOffcount + 1
                    Else
                        onOffcount = onOffcount - 1
                    End If
                    ' The last pair has no next even point, so it moves the count by one at most
                    ' and can never qualify below.
                    If i < (CBCount / 2 - 1) Then
                        If (temparray(2 * i + 2) > temparray(2 * i + 1)) Then
                            onOffcount = onOffcount + 1
                        Else
                            onOffcount = onOffcount - 1
                        End If
                    End If
                    SlopeS = temparray(2 * i) - temparray(2 * i + 1)
                    SlopeDiffAfterP = onOffcount - PreviousOnOff
                    ' Qualifies when both comparisons agree (change squared is 4) and the even-odd
                    ' step is small: SlopeS squared under 3000, i.e. its size below about 54.8.
                    ' Example: even 1020, odd 1000, next even 1018 gives +2 and SlopeS 20; 400 <
                    ' 3000, so 20 is summed and the window grows by 2.
                    If SlopeDiffAfterP * SlopeDiffAfterP = 4 And SlopeS * SlopeS < 3000 Then
                        OnOff = OnOff + SlopeS
                        onOffwindow = onOffwindow + 2
                    End If
                End If
            Next
            ' Correct first polarizing triad modification 3/22/94
            If onOffwindow > 10 Then
                ' More than five qualifying pairs are needed. The sum is divided by twice the pair
                ' count, so OnOff is half the mean step: six pairs of 20 give 120/12 = 10, then
                ' the ±30 clamp applies. With five or fewer, neither the correction nor the cosmic
                ' pass runs.
                OnOff = OnOff / onOffwindow
                'smooth on/off stuff
                If OnOff > 30 Then OnOff = 30
                If OnOff < -30 Then OnOff = -30
                For i = 0 To CBCount / 2 - 1
                    If temparray(2 * i) < 65535 And temparray(2 * i) > 0 Then
                        ' Half the step is taken from the even point and added to the odd one so
                        ' they meet: 1020 and 1000 with OnOff 10 both become 1010.
                        temparray(2 * i) = CInt(temparray(2 * i) - OnOff)
                        temparray(2 * i + 1) = CInt(temparray(2 * i + 1) + OnOff)
                    End If
                Next

                'cosmic suppression
                For i = 1 To CBCount - 2
                    ' Interior points below 3000 only. A point more than 30 above both neighbours,
                    ' or more than 30 below both, is replaced by the neighbours' mean: 1000, 1100,
                    ' 1010 gives deltaS 100 and SlopeDiffP 90, so 1100 becomes 1005. The pass runs
                    ' left to right, so a replaced value becomes the left neighbour of the next
                    ' test.
                    If temparray(i) < 3000 Then
                        deltaS = temparray(i) - temparray(i - 1)
                        SlopeDiffP = temparray(i) - temparray(i + 1)
                        If ((deltaS > 30) And (SlopeDiffP > 30)) Or ((deltaS < -30) And (SlopeDiffP < -30)) Then
                            temparray(i) = (temparray(i - 1) + temparray(i + 1)) / 2
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            ' gShowSpectra is cleared here as well, as ReadBytes does on its own failures.
            errstring = String.Format("SerialAcq: {0}", ex.Message)
            DebugLogWriteLine(errstring, ETrace.eBreif)
            gShowSpectra = False
        End Try

    End Sub

    ''' <summary>
    ''' Runs one scan over the 9600/19200 protocol: loads the device when it is heard broadcasting,
    ''' switches both ends to 19200, sends the scan request and feeds the reply to
    ''' SerialPort_ScanByteRx and SerialPort_ParseDataReceived. Results come out only through
    ''' globals (gnBadConnection, gShowSpectra, gstrUserMsg, gSerialStatus, gVoltage and the shared
    ''' scan arrays); temparray and NumPoints are not used.
    ''' </summary>
    Public Sub ReadBytes(ByRef temparray() As Int32, ByRef NumPoints As Int32)
        Dim EndTime As DateTime
        Dim StartTime As DateTime
        Dim ix As Int16
        Dim ScanBytes As Int32
        Dim Buf(0) As Byte
        Dim fsrdr As StreamReader = Nothing
        Dim ptsExpected As Int16 'num pts expected 
        Dim logmsg, bufstr, linein As String
        Try
            ' Reset at entry so only this call decides them; each failing branch below clears
            ' gShowSpectra or sets gnBadConnection to -1.
            gnBadConnection = 0
            gShowSpectra = True
            gScanAttempted = True
            DebugLogWriteLineTS("ReadBytes: listen for FW broadcast.", ETrace.eVerbose)
            ' Emptied before the reopen because CAL_WaitForAny treats any queued array as the
            ' broadcast; leftovers would count.
            CAL_Clear()
            With SerialPort
                ' Reopened at 9600 whatever its current rate, so each call starts the exchange
                ' from the same speed.
                If .IsOpen Then
                    .Close()
                    Thread.Sleep(2)
                End If
                .Settings.BaudRate = 9600
                .Open()
            End With
            ' Any array within 1.2 s counts as the broadcast; its bytes are not checked. With
            ' nothing heard, gSerialStatus stays Pending, the load is skipped, and the scan
            ' request below is still attempted.
            If CAL_WaitForAny(1200) Then
                gSerialStatus = ESerialRspStatus.eDone
            Else
                gSerialStatus = ESerialRspStatus.ePending
                DebugLogWriteLine("ReadBytes: no FW broadcast detected, attempting scan.", ETrace.eVerbose)
            End If
            If gSerialStatus = ESerialRspStatus.eDone Then
                StartTime = DateTime.Now
                CAL_Clear()
                DebugLogWriteLine("ReadBytes: FW broadcast detected. Sending Attn cmd.", ETrace.eVerbose)
                ' The same five-byte attention sequence InitSpectrometer sends. A 1 anywhere in
                ' the reply within 5 s is accepted; otherwise gnBadConnection becomes -1 and the
                ' scan request is skipped.
                Buf(0) = &H1B
                SerialPort.Output = Buf
                Buf(0) = &H52
                SerialPort.Output = Buf
                Buf(0) = &HFF
                SerialPort.Output = Buf
                Buf(0) = &H1B
                SerialPort.Output = Buf
                Buf(0) = &H52
                SerialPort.Output = Buf
                If CAL_WaitFor(Asc("1"), 5000) = False Then
                    DebugLogWriteLine("ReadBytes: timeout to Attn cmd.", ETrace.eBreif)
                    gnBadConnection = -1
                Else
                    DebugLogWriteLine("ReadBytes: Found 01.01 -- setting UniSpec to 19.2.", ETrace.eVerbose)
                    ' After a 1 s pause and a cleared queue, the device gets the rate command (the
                    ' 2 byte, noted as 19.2), then the local port is closed, set to 19200 and
                    ' reopened so both ends match before the load starts.
                    Thread.sleep(1000)
                    cal_Clear()
                    Buf(0) = &H1B
                    SerialPort.Output = Buf
                    Thread.sleep(1)
                    Buf(0) = Asc("B")
                    SerialPort.Output = Buf
                    Thread.sleep(1)
                    Buf(0) = Asc("2")  '19.2
                    SerialPort.Output = Buf
                    Thread.sleep(1)
                    SerialPort.Close()
                    Thread.sleep(1)
                    SerialPort.Settings.BaudRate = 19200
                    DebugLogWriteLine("ReadBytes: setting serial port to 19.2.", ETrace.eVerbose)
                    SerialPort.Open()
                    Thread.sleep(1)
                    CAL_Clear()
                    DebugLogWriteLine("ReadBytes.FWLoad: start.", ETrace.eVerbose)
                    Try
                        ' The reader is created inside this Try, so a file that cannot be opened
                        ' lands in the Catch and marks the connection bad before L is sent;
                        ' Finally closes it either way. The characters sent come from linein
                        ' below.
                        fsrdr = New StreamReader("\FlashFX Disk\UsScCf_v1.0\UNISPEC.S19", System.Text.Encoding.GetEncoding(1252))
                        Buf(0) = &H1B
                        SerialPort.Output = Buf
                        Buf(0) = Asc("L")
                        SerialPort.Output = Buf
                        linein = "S2080100007A0030004CS804000000FB"
                        ScanBytes = Len(linein)

                        ' Sent one character at a time; each echo is awaited up to 500 ms and a
                        ' missing one is only logged.
                        For ix = 1 To ScanBytes
                            bufstr = Mid(linein, ix, 1)
                            Buf(0) = Asc(RTrim(bufstr))
                            SerialPort.Output = Buf

                            If CAL_WaitFor(Buf(0), 500) = False Then
                                logmsg = String.Format("ReadBytes: target={0} not echoed..continuing.............", Chr(Buf(0)))
                                DebugLogWriteLine(logmsg, ETrace.eBreif)
                            End If
                            ' Cleared after every character because CAL_WaitFor searches
                            ' everything still queued: a stale echo of the same character would
                            ' otherwise satisfy the next wait at once.
                            CAL_Clear()
                        Next
                    Catch ex As Exception
                        logmsg = String.Format("ReadBytes.FWLoad: error sending S19={0}", Err.Description)
                        DebugLogWriteLine(logmsg, ETrace.eBreif)
                        gnBadConnection = -1
                    Finally
                        If IsNothing(fsrdr) = False Then
                            fsrdr.Close()
                        End If
                    End Try
                    Thread.Sleep(50)
                    ' Jump and start are sent only when the load raised no error.
                    If (gnBadConnection = 0) Then
                        DebugLogWriteLine("ReadBytes.FWJump: sending cmd.", ETrace.eVerbose)
                        Buf(0) = &H1B
                        SerialPort.Output = Buf
                        Buf(0) = Asc("J")
                        SerialPort.Output = Buf
                        If gSerialStatus = ESerialRspStatus.eError Then
                            DebugLogWriteLine("ReadBytes: setting bad connection flag'", ETrace.eBreif)
                            gnBadConnection = -1
                        ElseIf CAL_WaitFor(Asc(")"), 2000) = False Then
                            DebugLogWriteLine("ReadBytes: timeout to Jump cmd.", ETrace.eBreif)
                            gnBadConnection = -1
                            DebugLogWriteLine("ReadBytes: attempting to start anyway.", ETrace.eBreif)
                            Buf(0) = Asc("S")
                            SerialPort.Output = Buf
                        Else
                            DebugLogWriteLine("ReadBytes: sending S cmd.", ETrace.eVerbose)
                            Buf(0) = Asc("S")
                            SerialPort.Output = Buf
                        End If

                    End If
                End If
            End If


            ' Reached after a good load and also when no broadcast was heard; in the second case
            ' the port is still at 9600 and is moved to 19200 here.
            If gnBadConnection = 0 Then
                With SerialPort
                    If .Settings.BaudRate = 9600 Then
                        .Close()
                        Thread.sleep(1)
                        .Settings.BaudRate = 19200
                        .Open()
                        Thread.sleep(1)
                    End If
                End With
                CAL_Clear()
                DebugLogWriteLine("ReadBytes: sending scan request.", ETrace.eVerbose)
                ' Counters restart so SerialPort_ScanByteRx parses this scan from its first byte;
                ' the queue was just cleared for the same reason.
                gSerialStatus = ESerialRspStatus.ePending
                Buf(0) = &H2
                SerialPort.Output = Buf
                gScanBytesReceived = 0
                gNexBin = 0
                gNexByte = 0
                StartTime = DateTime.Now
                EndTime = StartTime.AddMilliseconds(5000)
                ' Each pass hands at most one queued array (the oldest) to SerialPort_ScanByteRx
                ' and sleeps 1 ms, for up to 5 s or until it reports Done or Error. StartTime is
                ' reused as the current time.
                Do Until ((DateTime.Compare(StartTime, EndTime) >= 0) Or gSerialStatus <> ESerialRspStatus.ePending)
                    SerialPort_ScanByteRx()
                    Thread.sleep(1)
                    StartTime = DateTime.Now
                Loop
                ' Only Done is parsed; Error (gPackedByteArray full) and timeout both take the
                ' Else branch.
                If gSerialStatus = ESerialRspStatus.eDone Then
                    SerialPort_ParseDataReceived()
                Else
                    ptsExpected = NumPts 'assume success
                    DebugLogWriteLine("ReadBytes: timeout to Scan cmd.", ETrace.eBreif)
                    gShowSpectra = False
                    gstrUserMsg = "Incomplete scan data from UniSpec..."
                End If
                ' ptsExpected is assigned only on the Else branch, so a parsed scan leaves it 0
                ' and gnBadConnection ends at 0, while a timeout or Error ends at -1.
                If ptsExpected = NumPts Then 'Was all spectra
                    gnBadConnection = -1
                Else
                    gnBadConnection = 0
                End If
            End If
        Catch commEx As OpenNETCF.IO.Serial.CommPortException
            logmsg = String.Format("ReadBytes: Serial port error={0}", commEx.Message)
            DebugLogWriteLine(logmsg, ETrace.eBreif)
            gShowSpectra = False
            gstrUserMsg = "Serial port error......on COM:" & gnPort
        Catch ex As Exception
            logmsg = String.Format("ReadBytes: error={0}", ex.Message)
            DebugLogWriteLine(logmsg, ETrace.eBreif)
            gShowSpectra = False
            gstrUserMsg = "Error attempting to scan..."
        Finally
            If Not IsNothing(gswDebugLog) Then gswDebugLog.Flush()
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds SerialPort on COMn: at aBaud. The old instance's handlers are removed before it is
    ''' closed and disposed, so its events no longer reach this module, and the same two handlers
    ''' are attached to the new one before Open. Exceptions leave a power-cycle message for the user
    ''' and clear gShowSpectra.
    ''' </summary>
    Public Sub SetDefCommParams(ByVal aPortNum As Short, ByVal aBaud As BaudRates)
        Dim comstr As String
        comstr = String.Format("COM{0}:", aPortNum)
        Try
            If IsNothing(SerialPort) = False Then
                RemoveHandler SerialPort.OnError, AddressOf SerialPort_OnErrorHdler
                RemoveHandler SerialPort.DataReceived, AddressOf SerialPort_DataReceived
                If SerialPort.IsOpen Then
                    SerialPort.Close()
                    Thread.sleep(5)
                End If
                SerialPort.Dispose()
                SerialPort = Nothing
            End If
            SerialPort = New OpenNETCF.IO.Serial.Port(comstr)
            If IsNothing(SerialPort) = False Then
                With SerialPort
                    ' DataReceived is raised once a byte is waiting, and InputLen 0 makes Input
                    ' return everything pending, so each event queues one array of whatever has
                    ' arrived.
                    .RThreshold = 1
                    .InputLen = 0
                    .SThreshold = 0
                    .Settings.BaudRate = aBaud
                    .Settings.ByteSize = 8
                    ' Parity 0 and StopBits 0 follow the Win32 DCB codes for no parity and one
                    ' stop bit; with ByteSize 8 this is 8N1.
                    .Settings.Parity = 0
                    .Settings.StopBits = 0

                    AddHandler SerialPort.OnError, AddressOf SerialPort_OnErrorHdler
                    AddHandler SerialPort.DataReceived, AddressOf SerialPort_DataReceived
                    Thread.Sleep(5)
                    .Open()
                    Thread.sleep(1)
                End With
            Else
                Dim logmsg As String
                logmsg = "Could not create " & comstr & " may already be in use."
                DebugLogWriteLine(logmsg, ETrace.eBreif)
                gShowSpectra = False
                gstrUserMsg = logmsg
            End If
        Catch commEx As OpenNETCF.IO.Serial.CommPortException
            Dim logmsg As String
            logmsg = String.Format("SetDefCommParams: Serial port err={0}", commEx.Message)
            DebugLogWriteLine(logmsg, ETrace.eBreif)
            gShowSpectra = False
            gstrUserMsg = "Problem setting " & comstr & " Please power cycle UniSpec."

        Catch ex As Exception
            Dim logmsg As String
            logmsg = String.Format("SetDefCommParams: Serial port err={0}", ex.Message)
            DebugLogWriteLine(logmsg, ETrace.eBreif)
            gShowSpectra = False
            gstrUserMsg = "Problem setting " & comstr & " Please power cycle UniSpec."
        End Try
    End Sub

    Private Sub SerialPort_FlagCharReceived()
        DebugLogWriteLine("Serial port flagchar handler invoked.", ETrace.eBreif)
    End Sub

    Private Sub SerialPort_HighWater()
        DebugLogWriteLine("Serial port highwater handler invoked.", ETrace.eBreif)
    End Sub

    Private Sub SerialPort_PowerEvent()
        DebugLogWriteLine("Serial port powerevent handler invoked.", ETrace.eBreif)
    End Sub
    ''' <summary>
    ''' Runs on the port's event path. Interlocked keeps the increment atomic against the scan
    ''' loops, which test gSerialErrors as a nonzero flag and reset it to 0 after reacting.
    ''' </summary>
    Private Sub SerialPort_OnErrorHdler(ByVal aErrMsg As String)
        Dim logmsg As String
        logmsg = String.Format("Serial port err handler invoked. Err={0}", aErrMsg)
        DebugLogWriteLine(logmsg, ETrace.eBreif)
        System.Threading.Interlocked.Increment(gSerialErrors)
    End Sub
    Private Sub SerialPort_DSRChange(ByVal aVal As Boolean)
        DebugLogWriteLine("Serial port DSR handler invoked. Arg=" & aVal, ETrace.eBreif)
    End Sub
    Private Sub SerialPort_RingChange(ByVal aVal As Boolean)
        DebugLogWriteLine("Serial port ring handler invoked. Arg=" & aVal, ETrace.eBreif)
    End Sub
    Private Sub SerialPort_CTSChange(ByVal aVal As Boolean)
        DebugLogWriteLine("Serial port CTS handler invoked. Arg=" & aVal, ETrace.eBreif)
    End Sub
    Private Sub SerialPort_RLSDChange(ByVal aVal As Boolean)
        DebugLogWriteLine("Serial port RLSD handler invoked. Arg=" & aVal, ETrace.eBreif)
    End Sub
    ''' <summary>
    ''' Takes at most the oldest queued array per call, copies its bytes to gPackedByteArray at
    ''' gScanBytesReceived and advances the bin/byte counters. The early Exit Sub statements run
    ''' inside the Try, so Finally still releases the lock. An array removed here is consumed even
    ''' when processing stops partway through it.
    ''' </summary>
    Private Sub SerialPort_ScanByteRx()
        Dim bArray As Byte()
        Dim ix As Int32
        Dim dtaLen As Int32
        Dim logmsg As String
        Try
            Monitor.Enter(pComArrayList)
            If pComArrayList.Count < 1 Then
                Exit Sub
            End If
            logmsg = String.Format("SP_ScanByteRx: found {0} arrays.", pComArrayList.Count)
            DebugLogWriteLine(logmsg, ETrace.eVerbose)
            bArray = CType(pComArrayList(0), Byte())
            pComArrayList.RemoveAt(0)
            DebugLogWriteLine("SP_ScanByteRx: removing array(0).", ETrace.eVerbose)
            If IsNothing(bArray) Then
                Exit Sub
            End If
            If bArray.Length = 0 Then
                Exit Sub
            End If
            dtaLen = bArray.Length - 1
            For ix = 0 To dtaLen
                ' The byte is stored before the bounds test, so the final slot is filled and then
                ' Error ends this array; its remaining bytes are dropped.
                gPackedByteArray(gScanBytesReceived) = bArray(ix)
                gScanBytesReceived = gScanBytesReceived + 1
                If gScanBytesReceived >= gPackedByteArray.Length Then
                    gSerialStatus = ESerialRspStatus.eError
                    Exit For
                End If
                ' Each of the NumPts bins takes one to four bytes: a byte above 127 says another
                ' follows, a byte of 127 or less ends the bin, and a fourth byte ends it
                ' regardless. Example: 133 then 3 is one two-byte bin.
                ' SerialPort_ParseDataReceived applies the same rule when decoding.
                Select Case gNexBin
                    Case Is < NumPts
                        Select Case gNexByte
                            Case 0, 1, 2
                                If bArray(ix) > 127 Then
                                    gNexByte = gNexByte + 1
                                Else
                                    gNexBin = gNexBin + 1 : gNexByte = 0
                                End If
                            Case 3
                                gNexBin = gNexBin + 1 : gNexByte = 0
                        End Select
                    ' After the last bin, exactly two more bytes complete the scan; they are the
                    ' voltage bytes SerialPort_ParseDataReceived reads after the bins.
                    Case Else
                        Select Case gNexByte
                            Case 0
                                gNexByte = gNexByte + 1
                            Case Else
                                ' gNexBin and gNexByte are global and persist between calls and
                                ' between scans. They are cleared here, when a scan
                                ' completes, and before each scan request in ReadBytes.
                                gNexByte = 0
                                gNexBin = 0
                                gSerialStatus = eDone
                                DebugLogWriteLine("SP_ScanByteRx: found last byte of scan.", ETrace.eVerbose)
                        End Select
                End Select
            Next
        Catch ex As Exception
            logmsg = String.Format("SP_ScanByteRx: err={0}", Err.Description)
            DebugLogWriteLine(logmsg, ETrace.eBreif)
        Finally
            Monitor.Exit(pComArrayList)
        End Try
    End Sub
    ''' <summary>
    ''' Turns the bytes gathered by SerialPort_ScanByteRx into NumPts cumulative values in the
    ''' shared temparray plus gVoltage. It relies on the framing SerialPort_ScanByteRx counted; with
    ''' gScanBytesReceived of 0 nothing is written.
    ''' </summary>
    Private Sub SerialPort_ParseDataReceived()
        Dim db0, db1, db2, db3 As Integer
        Dim ADdiff As Integer
        Dim ix As Integer
        Dim jx As Integer 'index into scan bytes
        Dim logmsg As String
        logmsg = String.Format("SP_ParseDataRx: parsing {0} bytes.", gScanBytesReceived)
        DebugLogWriteLine(logmsg, ETrace.eVerbose)
        If gScanBytesReceived > 0 Then
            For ix = 0 To gScanBytesReceived - 1
                ' Works on a copy in compbuf; positions past gScanBytesReceived keep whatever
                ' compbuf held before.
                compbuf(ix) = gPackedByteArray(ix)
            Next
            jx = -1
            For ix = 0 To NumPts - 1
                ' Each bin yields a signed difference. db0 carries six magnitude bits plus a sign
                ' flag at 64; db1 and db2 add seven bits each at weights 64 (2^6) and 8192 (2^13);
                ' db3 is used whole at 1048576 (2^20). A byte above 127 has its top bit stripped
                ' and says another byte follows.
                db1 = 0 : db2 = 0 : db3 = 0 : jx += 1
                If compbuf(jx) > 127 Then
                    db0 = compbuf(jx) - 128
                    jx += 1
                    If compbuf(jx) > 127 Then
                        db1 = compbuf(jx) - 128
                        jx = jx + 1
                        If compbuf(jx) > 127 Then
                            db2 = compbuf(jx) - 128
                            jx = jx + 1
                            db3 = compbuf(jx)
                        Else
                            db2 = compbuf(jx)
                        End If
                    Else
                        db1 = compbuf(jx)
                    End If
                Else
                    db0 = compbuf(jx)
                End If
                ' Example: bytes 133, 3 give db0 5 and db1 3, so the magnitude part is 3*64 = 192
                ' and the result 192 + 5 = 197. With db0 69 the sign flag is set: -192 - 69 + 64 =
                ' -197.
                ADdiff = db3 * 1048576 + db2 * 8192 + db1 * 64
                If db0 > 63 Then
                    ADdiff = -ADdiff - db0 + 64
                Else
                    ADdiff = ADdiff + db0
                End If
                ' The first bin is absolute and each later bin adds its difference to the previous
                ' value: 1000, 5, -3 decode to 1000, 1005, 1002. A misread byte therefore shifts
                ' every following point.
                If ix = 0 Then
                    temparray(ix) = ADdiff
                Else
                    temparray(ix) = temparray(ix - 1) + ADdiff
                End If
            Next

            'Add the voltage data to the scan data
            jx = jx + 1
            ' The two bytes after the last bin form a 16-bit count, high byte times 256 plus low
            ' byte, then scaled by 0.00975: bytes 2 and 100 give 612 and about 5.97.
            gVoltage = compbuf(jx) * NumPts
            jx = jx + 1
            gVoltage = gVoltage + compbuf(jx)
            gVoltage = gVoltage * 0.00975
            ' jx is now the index of the second voltage byte, so a complete scan needs
            ' gScanBytesReceived above jx; otherwise some values came from compbuf positions not
            ' filled by this scan.
            If jx >= gScanBytesReceived Then
                gShowSpectra = False
                gstrUserMsg = "Incomplete scan data from UniSpec..."
            End If
        End If
    End Sub
    ''' <summary>
    ''' Producer for pComArrayList, raised by the port when bytes arrive. A Nothing Input is only
    ''' logged; an empty array is still queued, CAL_WaitForAny counts it as a reply, and the other
    ''' consumers copy nothing from it.
    ''' </summary>
    Private Sub SerialPort_DataReceived()
        Dim bArray As Byte()
        Dim logmsg As String
        Try
            Monitor.Enter(pComArrayList)
            bArray = SerialPort.Input
            If IsNothing(bArray) Then
                logmsg = String.Format("SP_DataRx: rx nobuf list count={0}", pComArrayList.Count)
                DebugLogWriteLine(logmsg, ETrace.eVerbose)
            Else
                pComArrayList.Add(bArray)
                logmsg = String.Format("SP_DataRx: buffersize={0} list count={1}", bArray.Length, pComArrayList.Count)
                DebugLogWriteLine(logmsg, ETrace.eVerbose)
            End If
        Catch commEx As OpenNETCF.IO.Serial.CommPortException
            logmsg = String.Format("{0} SP_DataRx: Serial port err={1}", Now, commEx.Message)
            DebugLogWriteLine(logmsg, ETrace.eBreif)
        Catch ex As Exception
            logmsg = String.Format("SP_DataRx: err={0}", Err.Description)
            DebugLogWriteLine(logmsg, ETrace.eBreif)
        Finally
            Monitor.Exit(pComArrayList)
        End Try
    End Sub

    ''' <summary>
    ''' Clamps the requested globals into gIntegTime, gNumToAverage and gIntensity, then sends them,
    ''' or runs a full InitSpectrometer if the detector is not yet initialized. Example: a request
    ''' of 20 ms becomes 40 ms, and one above 32767 becomes 32767.
    ''' </summary>
    Public Sub SetRequestedScanParams()
        Dim ok As Boolean = True
        'check limits
        If gReqIntTime > Short.MaxValue Then
            gIntegTime = Short.MaxValue
        ElseIf gReqIntTime < 40 Then
            gIntegTime = 40
        Else
            gIntegTime = gReqIntTime
        End If

        ' Averages are cut so count times integration stays near 40000 ms: 5 averages at 10000 ms
        ' become 40000/10000 = 4. CShort rounds, so 3 at 15000 ms give 2.67, rounded to 3.
        If gReqNumtoa < 1 Then
            gNumToAverage = 1
        ElseIf gReqNumtoa * gIntegTime > 40000 Then
            gNumToAverage = CShort(40000 / gIntegTime)
        Else
            gNumToAverage = CShort(gReqNumtoa)
        End If

        ' Above 1023 clamps to 1023, while anything below 70 gives 0, not 70.
        If gReqIntens > 1023 Then
            gIntensity = 1023
        ElseIf gReqIntens < 70 Then
            gIntensity = 0
        Else
            gIntensity = CShort(gReqIntens)
        End If

        ' InitSpectrometer sends the same parameters at the end of its load, so only one of the
        ' two paths runs. gShowSpectra is cleared afterwards on both paths.
        If gDetectorInited Then
            SendScanParameters(CShort(gIntegTime), gNumToAverage, gIntensity, 0, 10, 1)
        Else
            ok = InitSpectrometer(CShort(gIntegTime), gNumToAverage, gIntensity, 0, 10, 1, False)
            If ok = False Then
                gMainForm.sbMain.Text = "Detector initialization FAILED. Please power cycle UniSpec."
                MsgBox("Detector initialization FAILED! Please power cycle UniSpec.", MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "UniSpec")
            End If
        End If
        gShowSpectra = False
    End Sub

    ''' <summary>
    ''' Each value goes out as two bytes, high then low (\ 256 and Mod 256): 1000 ms gives 3 and
    ''' 232. After clearing the queue it sends the byte 1, waits up to 5 s for any reply (content
    ''' unchecked), then sends the twelve bytes in parameter order, mostly 2 ms apart. Returns True
    ''' only when every byte was written; a missing reply returns False via Exit Try with nothing
    ''' further sent.
    ''' </summary>
    Public Function SendScanParameters(ByVal aIT As Short, ByVal aSPA As Short, ByVal aIntensity As Short, ByVal aScanNum As Short, Byval aInterval As Short, Byval aRA As Short) As Boolean
        Dim TStR1, TStR2, numA, numI, numAve, numAveLo, numNum, numNumLo, numInt, numIntLo, numRA, numRALo As Short
        Dim buf() As Byte
        Dim answer As Boolean = False
        buf = New Byte(0) {}
        numI = CShort(aIT \ 256)
        numA = CShort(aIT Mod 256)
        numAve = CShort(aSPA \ 256)
        numAveLo = CShort(aSPA Mod 256)
        TStR1 = CShort(aIntensity \ 256)
        TStR2 = CShort(aIntensity Mod 256)
        numNum = CShort(aScanNum \ 256)
        numNumLo = CShort(aScanNum Mod 256)
        numInt = CShort(aInterval \ 256)
        numIntLo = CShort(aInterval Mod 256)
        numRA = CShort(aRA \ 256)
        numRALo = CShort(aRA Mod 256)
        Dim logmsg As String
        Dim strMsg As String
        Try
            With SerialPort
                If .IsOpen = False Then
                    .Open()
                End If
                DebugLogWriteLine("SendScanParams: sending cmd.", ETrace.eVerbose)
                buf(0) = 1
                CAL_Clear()
                .Output = buf
                If CAL_WaitForAny(5000) = False Then
                    DebugLogWriteLine("SendScanParams: TO waiting for cmd echo", ETrace.eBreif)
                    Exit Try
                End If
                buf(0) = numI
                .Output = buf
                Thread.sleep(2)
                buf(0) = numA
                .Output = buf
                Thread.sleep(2)
                buf(0) = numAve
                .Output = buf
                Thread.sleep(2)
                buf(0) = numAveLo
                .Output = buf
                Thread.sleep(2)
                buf(0) = TStR1
                .Output = buf
                Thread.sleep(2)
                buf(0) = TStR2
                .Output = buf
                buf(0) = numNum
                .Output = buf
                Thread.sleep(2)
                buf(0) = numNumLo
                .Output = buf
                Thread.sleep(2)
                buf(0) = numInt
                .Output = buf
                Thread.sleep(2)
                buf(0) = numIntLo
                .Output = buf
                Thread.sleep(2)
                buf(0) = numRA
                .Output = buf
                Thread.sleep(2)
                buf(0) = numRALo
                .Output = buf
                answer = True
            End With
        Catch commEx As OpenNETCF.IO.Serial.CommPortException
            strMsg = "Serial port error sending scan params: " & commEx.Message
            MsgBox(strMsg, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "UniSpec")
            DebugLogWriteLine(strMsg, ETrace.eBreif)
        Catch ex As Exception
            strMsg = "Serial port error sending scan params: " & ex.Message
            MsgBox(strMsg, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "UniSpec")
            DebugLogWriteLine(strMsg, ETrace.eBreif)
        Finally
        End Try
        Return answer
    End Function

    ''' <summary>
    ''' Finds an integration time from one 40 ms, single-average probe scan, rounds it down to whole
    ''' 100 ms steps within 40 to 10000, restores the caller's average count with the same 40000 ms
    ''' cap, and sends the result. Unlike DoAutoIntegrationTime the factor is fractional, and the
    ''' final send does not check gDetectorInited.
    ''' </summary>
    Public Sub AutoSetIntegration()
        Dim counti As Single
        Try
            Dim SPA As Int16
            SPA = gNumToAverage
            gNumToAverage = 1
            gIntegTime = 40
            If gDetectorInited Then
                SendScanParameters(CShort(gIntegTime), gNumToAverage, gIntensity, 0, 10, 1)
            End If
            If gBeepOn Then gSoundPlayer.Play()
            'estimates
            ' A 40 ms probe scan gives the estimate: the factor that brings its brighter peak to
            ' gITLevel percent of 65535, as in DoAutoIntegrationTime. A failed probe leaves it at 0.
            Dim probe As ScansData.ScanObject = New ScansData.ScanObject(2000, "Data", Nothing, Nothing, 0, 0, 0, 0, 0, 0, 0, 0)
            If CAL_AckScanX(probe.m_RawBytes, gScanTimeoutMs) Then
                probe.CopyToSpectraArrays(20, False)
                ' peak starts at 1, so an all-zero probe cannot divide by zero. It is the largest
                ' value in rows 10 and 20 over slot 20's point count.
                Dim peak As Double = 1
                For ix As Integer = 0 To Spectra(20).NumPoints - 1
                    peak = Math.Max(peak, Math.Max(DataArray(10, ix), DataArray(20, ix)))
                Next
                ' Example: gITLevel 80 and peak 5000 give 52428/5000, a factor of about 10.49.
                counti = CSng(65535 * (gITLevel / 100) / peak)
            End If
            ' 40 ms times the factor, rounded down to whole hundreds: 40 * 10.4856 = 419.4, CInt
            ' gives 419, then Int(4.19) * 100 = 400. Results under 100 become 0 and the clamp
            ' lifts them to 40.
            gIntegTime = CInt(40 * counti)
            gIntegTime = Int((gIntegTime) / 100) * 100
            If gIntegTime > 10000 Then
                gIntegTime = 10000
            ElseIf gIntegTime < 40 Then
                gIntegTime = 40
            End If

            ' The average count set aside at the start is restored and then capped against the new
            ' time: 10 averages at 5000 ms become 8.
            gNumToAverage = SPA

            If gNumToAverage * gIntegTime > 40000 Then
                gNumToAverage = CShort(40000 / gIntegTime)
            End If
            SendScanParameters(CShort(gIntegTime), gNumToAverage, gIntensity, 0, 10, 1)
        Catch ex As Exception
            Dim strMsg As String
            strMsg = String.Format("{0} Error doing auto set integration. Retry Preferences Dialog.", ex.Message)
            DebugLogWriteLine(strMsg & "Scan params probably not sent.", ETrace.eBreif)
            MsgBox(strMsg, MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "UniSpec")
        Finally
        End Try
    End Sub

    Private Sub SerialPort_TxDone()
        
    End Sub

    ''' <summary>
    ''' Discards everything queued. Called before each command whose reply must be judged on fresh
    ''' data, because CAL_WaitFor and CAL_WaitForAny look at the whole queue.
    ''' </summary>
    Private Sub CAL_Clear()
        Dim logmsg As String
        Try
            Monitor.Enter(pComArrayList)
            logmsg = String.Format(" CAL_Clear: discarding {0} arrays", pComArrayList.Count)
            DebugLogWriteLine(logmsg, ETrace.eVerbose)
            pComArrayList.Clear()
        Catch ex As Exception
            logmsg = String.Format("CAL_Clear: err={0}", ex.Message)
            DebugLogWriteLine(logmsg, ETrace.eBreif)
        Finally
            Monitor.Exit(pComArrayList)
        End Try
    End Sub
    ''' <summary>
    ''' Polls every 1 ms until aTarget appears in any queued array or aTOms passes. Arrays are
    ''' inspected, not removed, so callers clear the queue before and after. gSerialStatus goes to
    ''' Pending at entry and Done on a match; a timeout leaves it Pending and returns False.
    ''' </summary>
    Private Function CAL_WaitFor(ByVal aTarget As Byte, ByVal aTOms As Int32) As Boolean
        Dim ok As Boolean = False
        Dim StartTime As DateTime = DateTime.Now
        Dim EndTime As DateTime = StartTime.AddMilliseconds(aTOms)
        Try
            Dim logmsg As String
            Dim ix, barraycount As Int32
            Dim jx As Int32
            Dim bArray As Byte()
            Dim bufcount As Int32
            gSerialStatus = ESerialRspStatus.ePending
            While (DateTime.Compare(StartTime, EndTime) < 0) And (gSerialStatus = ESerialRspStatus.ePending)
                Try
                    Monitor.Enter(pComArrayList)
                    barraycount = pComArrayList.Count

                    If barraycount > 0 Then
                        For ix = 0 To CInt(barraycount - 1)
                            bArray = CType(pComArrayList(ix), Byte())
                            bufcount = bArray.Length
                            If bufcount > 0 Then
                                For jx = 0 To CInt(bufcount - 1)
                                    ' The inner Exit For leaves only this array; the status test
                                    ' below then ends the outer loop, and the While condition ends
                                    ' the polling.
                                    If bArray(jx) = aTarget Then
                                        gSerialStatus = ESerialRspStatus.eDone
                                        ok = True
                                        logmsg = String.Format("CAL_WaitFor: found ............... target={0}", Chr(aTarget))
                                        DebugLogWriteLine(logmsg, ETrace.eVerbose)
                                        Exit For
                                    End If
                                Next 'jx
                            End If
                            If (gSerialStatus = ESerialRspStatus.eDone) Then
                                Exit For
                            End If
                        Next
                    End If
                Catch ex As Exception
                    logmsg = String.Format("CAL_WaitFor: err={0}", ex.Message)
                    DebugLogWriteLine(logmsg, ETrace.eBreif)
                Finally
                    Monitor.Exit(pComArrayList)
                End Try
                If gSerialStatus <> ESerialRspStatus.eDone Then
                    Thread.Sleep(1)
                End If
                StartTime = DateTime.Now
            End While
        Catch commEx As OpenNETCF.IO.Serial.CommPortException
            Dim logmsg As String
            logmsg = String.Format("CAL_WaitFor: OpenNETCF err={0}", commEx.Message)
            DebugLogWriteLine(logmsg, ETrace.eBreif)
        Catch ex As Exception
            Dim logmsg As String
            logmsg = String.Format("CAL_WaitFor: err={0}", ex.Message)
            DebugLogWriteLine(logmsg, ETrace.eBreif)
        Finally
        End Try

        Return ok
    End Function

    ''' <summary>
    ''' Returns True as soon as the queue holds any array, even an empty one, polling every 2 ms;
    ''' nothing is examined or removed. gSerialStatus is left Done on success and Pending on
    ''' timeout.
    ''' </summary>
    Private Function CAL_WaitForAny(ByVal aTOms As Int32) As Boolean
        Dim ok As Boolean = False
        Dim StartTime As DateTime = DateTime.Now
        Dim EndTime As DateTime = StartTime.AddMilliseconds(aTOms)

        gSerialStatus = ESerialRspStatus.ePending
        While (DateTime.Compare(StartTime, EndTime) < 0) And (gSerialStatus = ESerialRspStatus.ePending)
            Try
                Monitor.Enter(pComArrayList)
                Dim cnt As Int32 = pComArrayList.Count
                If (cnt > 0) Then
                    gSerialStatus = ESerialRspStatus.eDone
                    ok = True
                    Dim logmsg As String
                    logmsg = String.Format("CAL_WaitForAny: found {0} arrays.", cnt)
                    DebugLogWriteLine(logmsg, ETrace.eVerbose)
                End If
            Catch ex As Exception
                Dim logmsg As String
                logmsg = String.Format("CAL_WaitForAny: err={0}", ex.Message)
                DebugLogWriteLine(logmsg, ETrace.eBreif)
            Finally
                Monitor.Exit(pComArrayList)
            End Try
            If gSerialStatus <> ESerialRspStatus.eDone Then
                Thread.Sleep(2)
            End If
            StartTime = DateTime.Now
        End While

        Return ok
    End Function

    ''' <summary>
    ''' Requests one scan with byte 2 and copies replies into aBuffer from offset 0 until 1056 bytes
    ''' (16 bunches of 66) have arrived. A pass that received data and ends on a 66-byte boundary
    ''' sends byte 5 while fewer than 16 have been sent, and restarts the timeout from that moment;
    ''' a port error also sends 5, after a 100 ms pause. Returns True only when it ends with Done
    ''' before the deadline.
    ''' </summary>
    Public Function CAL_RequestScan(ByRef aBuffer As Byte(), ByVal aTOms As Int32) As Boolean
        Dim success As Boolean = False
        Dim StartTime As DateTime = DateTime.Now
        Dim EndTime As DateTime = StartTime.AddMilliseconds(aTOms)
        Dim ix, kx, barraycount As Int32
        Dim nx As Int16
        Dim bArray As Byte()
        Dim buf(0) As Byte
        Dim buflen As Int32
        Dim bunchCount As Int16
        Dim bytesCount As Short
        Dim lastErrCount As Int32
        Dim serialstatus As ESerialRspStatus
        lastErrCount = 0
        Try
            Dim logmsg As String

            ' The first call opens the port at 115200 and marks the detector initialized without
            ' running InitSpectrometer.
            If gDetectorInited = False Then
                SetDefCommParams(gnPort, 115200)
                gDetectorInited = True
            End If
            DebugLogWriteLineTS("*************  starting dual channel scan ************", ETrace.eVerbose)

            CAL_Clear()
            buf(0) = 2
            SerialPort.Output = buf
            Thread.Sleep(20)

            serialstatus = ESerialRspStatus.ePending
            gSerialErrors = 0
            Do While (DateTime.Compare(StartTime, EndTime) < 0) And serialstatus = ESerialRspStatus.ePending
                Try
                    Monitor.Enter(pComArrayList)
                    barraycount = pComArrayList.Count
                    bytesCount = 0
                    If barraycount > 0 Then
                        For ix = 0 To barraycount - 1
                            bArray = CType(pComArrayList(0), Byte())
                            pComArrayList.RemoveAt(0)
                            buflen = bArray.Length()
                            DebugLogWriteLine("Req_Scan: buflen= " & buflen, ETrace.eVerbose)
                            If buflen > 0 Then
                                bytesCount = CShort(buflen)
                                For kx = 0 To buflen - 1
                                    aBuffer(nx) = bArray(kx)
                                    nx = nx + 1
                                    If nx >= aBuffer.Length Then
                                        serialstatus = ESerialRspStatus.eError
                                        Exit For
                                    End If
                                    ' Done is set once 1056 bytes are in, but the current array is
                                    ' still copied to its end; the loop condition stops polling
                                    ' afterwards. Reaching aBuffer's length first sets Error
                                    ' instead.
                                    If nx >= 1056 Then
                                        serialstatus = ESerialRspStatus.eDone
                                    End If
                                Next 'kx
                            End If
                            If serialstatus = ESerialRspStatus.eError Then
                                Exit For
                            End If
                        Next 'ix
                    End If
                Catch ex As Exception
                    logmsg = String.Format("CAL_ReqScan withinWhile: err={0}", ex.Message)
                    DebugLogWriteLine(logmsg, ETrace.eBreif)
                    serialstatus = ESerialRspStatus.eError
                Finally
                    Monitor.Exit(pComArrayList)
                End Try
                lastErrCount = gSerialErrors
                ' The boundary test uses this pass's arrays only: arrays of 60 and 6 bytes in one
                ' pass reach 66 and trigger a 5, while 66 and 10 reach 76 and wait for a later
                ' pass that ends on a multiple. With Option Strict Off, a nonzero error count
                ' counts as True.
                If ((bytesCount > 0 And nx > 0) And (nx Mod 66) = 0 And (bunchCount < 16)) Or lastErrCount Then
                    buf(0) = 5
                    SerialPort.Output = buf
                    bunchCount = CShort(bunchCount + 1)
                    ' After an error the count is cleared, the loop waits 100 ms, and an error on
                    ' the sixteenth handshake ends the request as Error.
                    If lastErrCount Then
                        gSerialErrors = 0
                        Thread.Sleep(100)
                        If bunchCount = 16 Then
                            serialstatus = ESerialRspStatus.eError
                        End If
                    Else
                        Thread.Sleep(10)
                    End If
                    EndTime = StartTime.AddMilliseconds(aTOms)
                Else
                    Thread.Sleep(1)
                End If
                StartTime = DateTime.Now
            Loop
        Catch commEx As OpenNETCF.IO.Serial.CommPortException
            Dim logmsg As String
            logmsg = String.Format("Req_Scan: OpenNETCF err={0}", commEx.Message)
            DebugLogWriteLine(logmsg, ETrace.eBreif)
            serialstatus = ESerialRspStatus.eError
        Catch ex As Exception
            Dim logmsg As String
            logmsg = String.Format("Req_Scan outsideWhile: err={0}", ex.Message)
            DebugLogWriteLine(logmsg, ETrace.eBreif)
            serialstatus = ESerialRspStatus.eError
        Finally
        End Try
        ' Timeout is tested first, so a request that ran out of time is logged as such even if its
        ' status is Error.
        If DateTime.Compare(StartTime, EndTime) >= 0 Then
            DebugLogWriteLine("CAL_ReqScan: ------request timed out: bunches remaining to RX=" & 16 - bunchCount, ETrace.eBreif)
            success = False
        ElseIf serialstatus <> ESerialRspStatus.eDone Then
            DebugLogWriteLine("CAL_ReqScan: -----request incountered ERROR: bunches requested=" & bunchCount, ETrace.eBreif)
            success = False
        Else
            success = True
        End If
        Return success
    End Function

    ''' <summary>
    ''' Collects 16 bunches of 66 bytes into aBuffer at bunchCount * 66, so aBuffer needs at least
    ''' 1056 bytes. Each full bunch is answered with byte 5 and restarts the timeout; a timeout or
    ''' port error sends byte 6, clears the queue and restarts the current bunch.
    ''' </summary>
    Public Function CAL_AckScan(ByRef aBuffer As Byte(), ByVal aTOms As Int32) As Boolean
        Dim success As Boolean = False
        Dim StartTime As DateTime = DateTime.Now
        Dim EndTime As DateTime = StartTime.AddMilliseconds(aTOms)
        Dim ix, kx, barraycount As Int32
        Dim bArray As Byte()
        Dim buf(0) As Byte
        Dim buflen As Int32
        Dim bunchCount As Integer
        Dim bytesCount As Integer
        Dim lastErrCount As Int32
        Dim serialstatus As ESerialRspStatus

        bunchCount = 0
        lastErrCount = 0
        Try
            If gDetectorInited = False Then
                SetDefCommParams(gnPort, 115200)
                gDetectorInited = True
            End If
            CAL_Clear()
            buf(0) = 2
            SerialPort.Output = buf

            Thread.Sleep(30)

            serialstatus = ESerialRspStatus.ePending
            gSerialErrors = 0
            ' No deadline of its own: the loop ends on the sixteenth bunch, on the fourth timeout
            ' or error since the last good bunch (after three naks), or on an exception.
            Do
                Monitor.Enter(pComArrayList)
                barraycount = pComArrayList.Count
                ' The lock is released on both branches before sleeping or sending, so the receive
                ' event can queue more while the handshake goes out.
                If barraycount = 0 Then
                    Monitor.Exit(pComArrayList)
                    Thread.Sleep(1)
                Else
                    For ix = 0 To barraycount - 1
                        bArray = CType(pComArrayList(0), Byte())
                        pComArrayList.RemoveAt(0)
                        buflen = bArray.Length
                        DebugLogWriteLine("CAL_AckScan: buflen= " & buflen & " count left=" & pComArrayList.Count, ETrace.eVerbose)
                        If buflen > 0 Then
                            For kx = 0 To buflen - 1
                                aBuffer(bunchCount * 66 + bytesCount) = bArray(kx)
                                bytesCount = bytesCount + 1
                                If bytesCount = 66 Then
                                    Exit For
                                End If
                            Next
                        End If
                        ' Once 66 bytes are in, the rest of the current array is left unread and
                        ' no further arrays are taken this pass; that array was already removed,
                        ' so its remaining bytes are lost, while later arrays wait for the next
                        ' pass.
                        If bytesCount = 66 Then
                            Exit For
                        End If
                    Next 'ix
                    Monitor.Exit(pComArrayList)
                End If
                'Bunch gathering state machine 
                If bytesCount = 66 Then
                    ' Byte 5 acknowledges the bunch; the deadline, byte count and error count
                    ' restart for the next one.
                    buf(0) = 5
                    SerialPort.Output = buf
                    Thread.sleep(1)
                    EndTime = StartTime.AddMilliseconds(aTOms)
                    bytesCount = 0
                    bunchCount = bunchCount + 1
                    lastErrCount = 0
                    DebugLogWriteLine("Cal_AckScan: sent ack=" & bunchCount, ETrace.eBreif)
                    If bunchCount >= 16 Then
                        success = True
                        Exit Do
                    End If
                End If

                'Check if we have to nack
                If (DateTime.Compare(StartTime, EndTime) > 0) Or gSerialErrors Then
                    ' Three naks in a row end the scan as failed; lastErrCount returns to 0
                    ' whenever a bunch completes.
                    If lastErrCount >= 3 Then
                        Exit Do
                    End If
                    buf(0) = 6
                    SerialPort.Output = buf
                    Thread.sleep(1)
                    Monitor.Enter(pComArrayList)
                    ' The queue is emptied after the nak so partial bytes of the rejected bunch
                    ' are not counted toward its resend.
                    pComArrayList.Clear()
                    Monitor.Exit(pComArrayList)
                    EndTime = StartTime.AddMilliseconds(aTOms)
                    bytesCount = 0
                    gSerialErrors = 0
                    lastErrCount = lastErrCount + 1
                    DebugLogWriteLine("Cal_AckScan: sent nak=" & lastErrCount, ETrace.eBreif)
                End If
                StartTime = DateTime.Now
            Loop
        Catch commEx As OpenNETCF.IO.Serial.CommPortException
            Dim logmsg As String
            logmsg = String.Format("CAL_AckScan: OpenNETCF err={0}", commEx.Message)
            DebugLogWriteLine(logmsg, ETrace.eBreif)
            serialstatus = ESerialRspStatus.eError
        Catch ex As Exception
            Dim logmsg As String
            logmsg = String.Format("CAL_AckScan generic err={0}", ex.Message)
            DebugLogWriteLine(logmsg, ETrace.eBreif)
            serialstatus = ESerialRspStatus.eError
        End Try

        Return success
    End Function

    ''' <summary>
    ''' Same 16 x 66 handshake as CAL_AckScan but staged: every queued array is appended to arybuf,
    ''' and whenever 66 or more unconsumed bytes exist one bunch is copied to aBuffer at mx and
    ''' acknowledged with byte 5. A timeout or port error sends byte 6 and restarts the current
    ''' bunch. NextScan, DarkScan and both auto-integration routines use this version.
    ''' </summary>
    Public Function CAL_AckScanX(ByRef aBuffer As Byte(), ByVal aTOms As Int32) As Boolean
        Dim success As Boolean = False
        Dim StartTime As DateTime = DateTime.Now
        Dim EndTime As DateTime = StartTime.AddMilliseconds(aTOms)
        ' Staging buffer of 2001 bytes; buflast is the fill level and nextcnt the first unconsumed
        ' byte.
        Dim arybuf(2000) As Byte
        Dim count As Integer = 0
        Dim ix, mx, barraycount As Integer
        Dim bArray As Byte()
        Dim buflen As Int32
        Dim nextcnt As Integer = 0
        Dim logmsg As String
        Dim buflast As Integer = 0
        Dim buf(0) As Byte
        Dim bunchCount As Integer = 0
        Try

            If gDetectorInited = False Then
                SetDefCommParams(gnPort, 115200)
                gDetectorInited = True
            End If
            CAL_Clear()
            buf(0) = 2
            SerialPort.Output = buf
            gSerialErrors = 0

            Do
                Thread.Sleep(2)
                Monitor.Enter(pComArrayList)
                Try
                    barraycount = pComArrayList.Count 'search each array
                    For ix = 0 To barraycount - 1
                        bArray = CType(pComArrayList(0), Byte())
                        pComArrayList.RemoveAt(0)
                        buflen = bArray.Length
                        Array.Copy(bArray, 0, arybuf, buflast, buflen)
                        buflast = buflast + buflen
                    Next
                Finally
                    Monitor.Exit(pComArrayList)
                End Try
                'Bunch gathering state machine 
                If (DateTime.Compare(StartTime, EndTime) > 0) Or gSerialErrors Then
                    ' Naks are counted in bunchCount, which each good bunch resets to 0: a third
                    ' timeout or error in a row ends the scan after two naks. Resetting buflast
                    ' and nextcnt discards staged bytes so the resend starts clean; mx is
                    ' unchanged, so the resend lands where the failed bunch would have.
                    If bunchCount >= 2 Then
                        Debuglogwriteline("CAL_AckScanX: naks=2 give up.", ETrace.eBreif)
                        Exit Do
                    End If
                    buf(0) = 6
                    SerialPort.Output = buf
                    EndTime = StartTime.AddMilliseconds(aTOms)
                    bunchCount = bunchCount + 1
                    nextcnt = 0
                    buflast = 0
                    If gSerialErrors Then
                        gSerialErrors = 0
                        Debuglogwriteline("Cal_AckScanX: serial port error, sent nak=" & bunchCount, ETrace.eBreif)
                    Else
                        Debuglogwriteline("Cal_AckScanX: timeout error, sent nak=" & bunchCount, ETrace.eBreif)
                    End If
                Else
                    ' At most one bunch per pass: after copying 66 bytes any extra staged bytes
                    ' are dropped, which also ends the While. Example: one 70-byte array fills
                    ' buflast to 70; bytes 0 to 65 become the bunch, and 4 are logged as discarded
                    ' with nextcnt moved to 70.
                    While (buflast - nextcnt) >= 66
                        Array.Copy(arybuf, nextcnt, aBuffer, mx, 66)
                        buf(0) = 5
                        SerialPort.Output = buf
                        Thread.sleep(1)
                        nextcnt = nextcnt + 66
                        mx = mx + 66
                        ' With Option Strict Off the nonzero remainder counts as True.
                        If (buflast - nextcnt) Then
                            Debuglogwriteline("CAL_AckScanX: bytes discarded=" & buflast - nextcnt, ETrace.eBreif)
                            nextcnt = buflast
                        End If
                        EndTime = StartTime.AddMilliseconds(aTOms)
                        count = count + 1
                        bunchCount = 0
                        ' Success needs 16 bunches, by which point mx has advanced to 1056.
                        If count >= 16 Then
                            success = True
                            Exit Do 'done
                        End If
                    End While
                End If
                StartTime = DateTime.Now
            Loop
        Catch commEx As OpenNETCF.IO.Serial.CommPortException
            logmsg = String.Format("CAL_AckScan: OpenNETCF err={0}", commEx.Message)
            DebugLogWriteLine(logmsg, ETrace.eBreif)
        Catch ex As Exception
            logmsg = String.Format("CAL_AckScan generic err={0}", ex.Message)

            DebugLogWriteLine(logmsg, ETrace.eBreif)
        End Try
        Return success
    End Function

    ''' <summary>
    ''' Full bring-up: checks that both firmware files for the chosen speed exist, resets the
    ''' hardware, opens the port at 9600, and for each channel sends its opening bytes, moves both
    ''' ends to 115200, streams the file text character by character with echo checks, then sends
    ''' jump and start followed by the scan parameters. Returns True only when the second channel
    ''' reaches its final step with no error recorded.
    ''' </summary>
    Public Function InitSpectrometer(ByVal aIT As Short, ByVal aSPA As Short, ByVal aIntensity As Short, ByVal aScanNun As Short, ByVal aInterval As Short, ByVal aRA As Short, ByVal aHiSpd As Boolean) As Boolean
        Dim answer As Boolean = False
        Dim Buf(0) As Byte
        Dim linein, logmsg, bufstr, strMsg As String
        Dim ix As Int16
        Dim ScanBytes As Int32
        Dim fsrdr As StreamReader = Nothing
        Dim StartTime As DateTime
        Dim fileinfo, fileinfo2 As FileInfo
        Dim MyBanner As New MsgBanner
        ' gDetectorInited is set before anything is tried. It is cleared at the end when
        ' gnBadConnection is -1 or the init did not complete.
        gDetectorInited = True
        Try
            Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
            ' Both files for the chosen speed must exist before anything is sent; Exit Try goes
            ' through Finally, closing the banner, and the call returns False.
            If aHiSpd Then
                fileinfo = New FileInfo(gstrAppPath & "\UNIMA300.S19")
                fileinfo2 = New FileInfo(gstrAppPath & "\UNISL300.S19")
                If fileinfo.Exists = False Then
                    MsgBox("Init failed: file UniMa300.S19 not found.", MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "UniSpec")
                    Exit Try
                End If
                If fileinfo2.Exists = False Then
                    MsgBox("Init failed: file UniSl300.S19 not found.", MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "UniSpec")
                    Exit Try
                End If
            Else
                fileinfo = New FileInfo(gstrAppPath & "\UNIMASTR.S19")
                fileinfo2 = New FileInfo(gstrAppPath & "\UNISLAVE.S19")
                If fileinfo.Exists = False Then
                    MsgBox("Init failed: file UniMastr.S19 not found.", MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "UniSpec")
                    Exit Try
                End If
                If fileinfo2.Exists = False Then
                    MsgBox("Init failed: file UniSlave.S19 not found.", MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "UniSpec")
                    Exit Try
                End If
            End If
            
            MyBanner.lblMsgBanner1.Text = "Rebooting detector channels..."
            MyBanner.lblMsgBanner2.Text = ""
            MyBanner.lblMsgBanner3.Text = ""
            MyBanner.Show()
            MyBanner.Refresh()

            Thread.Sleep(100)
            ' ResetDetectors blocks for about 4 s; gnBadConnection is cleared only after it, so a
            ' -1 left by an earlier call does not carry over.
            ResetDetectors()
            gnBadConnection = 0

            MyBanner.lblMsgBanner1.Text = "Resetting COM2:..."
            MyBanner.refresh()

            SetDefCommParams(gnPort, 9600)
            ' Up to ten Open attempts, 1 ms apart; the check after the loop reports failure.
            For ix = 0 To 9
                If SerialPort.IsOpen = True Then
                    Exit For
                End If
                SerialPort.Open()
                Thread.Sleep(1)
            Next
            If SerialPort.IsOpen = False Then
                strMsg = "Failed to open serial port."
                MsgBox(strMsg, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "UniSpec")
                DebugLogWriteLine("InitSpect: " & strMsg, ETrace.eBreif)
                Exit Try
            End If

            ' Files over 10000 bytes get the longer-wait banner text.
            If fileinfo.Length > 10000 Then
                MyBanner.lblMsgBanner2.Text = "Downloading program to channel A...this may take 3-4 minutes"
            Else
                MyBanner.lblMsgBanner2.Text = "Downloading program to channel A..."
            End If
            MyBanner.Refresh()
            'kick channel A
            Thread.Sleep(100)
            CAL_Clear()
            DebugLogWriteLine("Init: Sending Attn cmd.", ETrace.eVerbose)
            ' Attention sequence for channel A; as in ReadBytes, a 1 anywhere in the reply within
            ' 5 s is accepted.
            buf(0) = &H1B
            SerialPort.Output = Buf
            Buf(0) = &H52
            SerialPort.Output = Buf
            Buf(0) = &HFF
            SerialPort.Output = Buf
            Buf(0) = &H1B
            SerialPort.Output = Buf
            Buf(0) = &H52
            SerialPort.Output = Buf
            StartTime = DateTime.Now
            If CAL_WaitFor(Asc("1"), 5000) = False Then
                DebugLogWriteLine("Init: timeout to Attn cmd.", ETrace.eBreif)
                gnBadConnection = -1
                strMsg = "Unispec did not respond to Attention command."
                MsgBox(strMsg, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "UniSpec")
                Exit Try
            End If
            DebugLogWriteLine("Init: Found 01.01 -- setting UniSpec to 115.2.", ETrace.eVerbose)
            Thread.Sleep(1000)
            CAL_Clear()
            'clude.....  19.2 (2).....  115 (1).......57.6 (0)
            Buf(0) = &H1B
            SerialPort.Output = Buf
            Thread.Sleep(1)
            Buf(0) = Asc("B")
            SerialPort.Output = Buf
            Thread.Sleep(1)
            Buf(0) = Asc("1") '115
            SerialPort.Output = Buf
            Thread.Sleep(1)
            SerialPort.Close()
            Thread.Sleep(1)
            ' The port is switched only after the rate command has gone out at the old speed:
            ' Close, set 115200, Open.
            SerialPort.Settings.BaudRate = 115200
            DebugLogWriteLine("Init: setting serial port to 115.2.", ETrace.eVerbose)
            SerialPort.Open()
            Thread.Sleep(1)
            CAL_Clear()
            DebugLogWriteLine("Init: start fw xfer.", ETrace.eVerbose)
            Try
                If aHiSpd Then
                    fsrdr = New StreamReader(gstrAppPath & "\UNIMA300.S19", System.Text.Encoding.GetEncoding(1252))
                Else
                    fsrdr = New StreamReader(gstrAppPath & "\UNIMASTR.S19", System.Text.Encoding.GetEncoding(1252))
                End If
                Buf(0) = &H1B
                SerialPort.Output = Buf
                Buf(0) = Asc("L")
                SerialPort.Output = Buf
                ' Progress counts characters sent against the file length in bytes; line
                ' terminators are never sent or counted, so with the single-byte code page the
                ' value stays within Maximum.
                MyBanner.pbrMsgBanner.Maximum = fileinfo.Length
                MyBanner.pbrMsgBanner.Value = 0
                Do
                    ' At end of file ReadLine returns Nothing; Len(Nothing) is 0, so nothing is
                    ' sent and the test below ends the loop.
                    linein = fsrdr.ReadLine
                    ScanBytes = Len(linein)
                    For ix = 1 To ScanBytes
                        MyBanner.pbrMsgBanner.Value += 1
                        MyBanner.Refresh()
                        bufstr = Mid(linein, ix, 1)
                        Buf(0) = Asc(RTrim(bufstr))
                        SerialPort.Output = Buf
                        ' Each character's echo is awaited 250 ms and the queue is cleared after
                        ' it, as in ReadBytes.
                        If CAL_WaitFor(Buf(0), 250) = False Then
                            logmsg = String.Format("Init: target={0} not echoed..continuing.............", Chr(Buf(0)))
                            DebugLogWriteLine(logmsg, ETrace.eBreif)
                        End If
                        CAL_Clear()
                    Next
                    ' Reading stops at this exact line, or at the end of the file.
                    If IsNothing(linein) OrElse linein = "S804000000FB" Then Exit Do
                Loop
            Catch ex As Exception
                logmsg = String.Format("Init: error sending master S19={0}", Err.Description)
                DebugLogWriteLine(logmsg, ETrace.eBreif)
                gnBadConnection = -1
            Finally
                If IsNothing(fsrdr) = False Then
                    fsrdr.Close()
                End If
            End Try
            Thread.Sleep(50)
            ' Jump, start and the scan parameters go to channel A only when its load raised no
            ' error. The 500 ms pause comes between the start byte and the parameter command;
            ' SendScanParameters' result is not checked.
            If gnBadConnection = 0 Then
                DebugLogWriteLine("Init: sending J cmd.", ETrace.eVerbose)
                Buf(0) = &H1B
                SerialPort.Output = Buf
                Buf(0) = Asc("J")
                SerialPort.Output = Buf
                If gSerialStatus = ESerialRspStatus.eError Then
                    DebugLogWriteLine("Init: event setting bad connection flag'", ETrace.eBreif)
                    gnBadConnection = -1
                Else
                    If CAL_WaitFor(Asc(")"), 2000) = False Then
                        DebugLogWriteLine("Init: timeout to Jump cmd.", ETrace.eBreif)
                        gnBadConnection = -1
                        DebugLogWriteLine("Init: attempting to start anyway.", ETrace.eBreif)
                        Buf(0) = Asc("S")
                        SerialPort.Output = Buf
                    Else
                        DebugLogWriteLine("Init: sending S cmd.", ETrace.eVerbose)
                        Buf(0) = Asc("S")
                        SerialPort.Output = Buf
                    End If
                    Thread.Sleep(500)
                    SendScanParameters(aIT, aSPA, aIntensity, aScanNun, aInterval, aRA)
                End If
            End If

            ' Channel B runs even when channel A failed; only its own jump, start, parameters and
            ' final Z depend on gnBadConnection. The port goes back to 9600 before the Y byte is
            ' sent.
            With SerialPort
                If .IsOpen Then
                    .Close()
                    Thread.sleep(10)
                End If
                .Settings.BaudRate = 9600
                .Open()
                Thread.Sleep(10)
            End With
            If fileinfo2.Length > 10000 Then
                MyBanner.lblMsgBanner3.Text = "Downloading program to channel B...this may take 3-4 minutes"
            Else
                MyBanner.lblMsgBanner3.Text = "Downloading program to channel B..."
            End If
            MyBanner.Refresh()
            'kick channel B
            Thread.Sleep(100)
            ' Y is sent at 9600, then the rate command moves the device to 115200, the port
            ' follows, and Y is sent again at the new speed before the queue is cleared.
            Buf(0) = Asc("Y")
            SerialPort.Output = Buf
            DebugLogWriteLine("Init: Slave -- setting UniSpec to 115.2.", ETrace.eVerbose)
            Thread.Sleep(1000)
            CAL_Clear()
            Buf(0) = &H1B
            SerialPort.Output = Buf
            Thread.Sleep(1)
            Buf(0) = Asc("B")
            SerialPort.Output = Buf
            Thread.Sleep(1)
            Buf(0) = Asc("1") '115
            SerialPort.Output = Buf
            Thread.Sleep(1)
            SerialPort.Close()
            Thread.Sleep(1)
            SerialPort.Settings.BaudRate = 115200
            DebugLogWriteLine("Init: setting serial port to 115.2.", ETrace.eVerbose)
            SerialPort.Open()
            Thread.Sleep(1)
            Buf(0) = Asc("Y")
            SerialPort.Output = Buf
            CAL_Clear()
            DebugLogWriteLine("Init: start fw xfer for slave.", ETrace.eVerbose)
            Try
                If aHiSpd Then
                    fsrdr = New StreamReader(gstrAppPath & "\UNISL300.S19", System.Text.Encoding.GetEncoding(1252))
                Else
                    fsrdr = New StreamReader(gstrAppPath & "\UNISLAVE.S19", System.Text.Encoding.GetEncoding(1252))
                End If
                Buf(0) = &H1B
                SerialPort.Output = Buf
                Buf(0) = Asc("L")
                SerialPort.Output = Buf
                ' The progress bar restarts, measured against the channel B file.
                MyBanner.pbrMsgBanner.Maximum = fileinfo2.Length
                MyBanner.pbrMsgBanner.Value = 0
                Do
                    linein = fsrdr.ReadLine
                    ScanBytes = Len(linein)
                    For ix = 1 To ScanBytes
                        MyBanner.pbrMsgBanner.Value += 1
                        MyBanner.Refresh()
                        bufstr = Mid(linein, ix, 1)
                        Buf(0) = Asc(RTrim(bufstr))
                        SerialPort.Output = Buf
                        If CAL_WaitFor(Buf(0), 250) = False Then
                            logmsg = String.Format("Init: target={0} not echoed..continuing.............", Chr(Buf(0)))
                            DebugLogWriteLine(logmsg, ETrace.eBreif)
                        End If
                        CAL_Clear()
                    Next
                    If IsNothing(linein) OrElse linein = "S804000000FB" Then Exit Do
                Loop
            Catch ex As Exception
                logmsg = String.Format("Init: error sending slave S19={0}", Err.Description)
                DebugLogWriteLine(logmsg, ETrace.eBreif)
                gnBadConnection = -1
            Finally
                If IsNothing(fsrdr) = False Then
                    fsrdr.Close()
                End If
            End Try
            Thread.Sleep(50)
            If gnBadConnection = 0 Then
                DebugLogWriteLine("Init: sending J cmd.", ETrace.eVerbose)
                Buf(0) = &H1B
                SerialPort.Output = Buf
                Buf(0) = Asc("J")
                SerialPort.Output = Buf
                If gSerialStatus = ESerialRspStatus.eError Then
                    DebugLogWriteLine("Init: event setting bad connection flag'", ETrace.eBreif)
                    gnBadConnection = -1
                Else
                    If CAL_WaitFor(Asc(")"), 2000) = False Then
                        DebugLogWriteLine("Init: timeout to Jump cmd.", ETrace.eBreif)
                        gnBadConnection = -1
                        DebugLogWriteLine("Init: attempting to start anyway.", ETrace.eBreif)
                        Buf(0) = Asc("S")
                        SerialPort.Output = Buf
                    Else
                        DebugLogWriteLine("Init: sending S cmd.", ETrace.eVerbose)
                        Buf(0) = Asc("S")
                        SerialPort.Output = Buf
                    End If
                    SendScanParameters(aIT, aSPA, aIntensity, aScanNun, aInterval, aRA)
                    ' Sent after the parameters; answer is set True only on this path.
                    Buf(0) = Asc("Z")
                    SerialPort.Output = Buf
                    answer = True
                End If
            End If

        Catch commEx As OpenNETCF.IO.Serial.CommPortException
            logmsg = String.Format("Init: OpenNETCF err={0}", commEx.Message)
            DebugLogWriteLine(logmsg, ETrace.eBreif)
            gnBadConnection = -1
        Catch ex As Exception
            logmsg = String.Format("Init: err={0}", ex.Message)
            DebugLogWriteLine(logmsg, ETrace.eBreif)
            gnBadConnection = -1
        Finally
            MyBanner.Hide()
            MyBanner.Close()
        End Try
        If gnBadConnection = -1 Or answer = False Then
            gDetectorInited = False
            answer = False
        End If
        Cursor.Current = System.Windows.Forms.Cursors.Default
        Return answer
    End Function

    ''' <summary>
    ''' Scans into buffer gCurrentScanBufferID, running InitSpectrometer first if needed.
    ''' CAL_AckScanX gathers the raw bytes into the buffer's m_RawBytes; only on success is
    ''' UpdateFromBuffer called with the time, integration time and averages, and gRefreshIndices
    ''' set.
    ''' </summary>
    Public Function NextScan() As Boolean
        Dim success As Boolean = False
        Dim rawbytesarray() As Byte
        Dim scanAL As Collections.ArrayList = gScanData.GetScansAL()

        If gBeepOn Then gSoundPlayer.Play()

        If gDetectorInited = False Then
            ' Initialization uses the current integration time and averages with intensity 0; on
            ' failure autoscan is stopped and the scan is not attempted.
            success = InitSpectrometer(CShort(gIntegTime), gNumToAverage, 0, 0, 10, 1, False)
            If success = False Then
                If gAutoScanningOn Then
                    AutoScanOff()
                End If
                MsgBox("Detector initialization FAILED! Scanning aborted.", MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "UniSpec")
                Return success
            End If
        End If
        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

        ' An out-of-range buffer ID is only logged and returns False.
        If gCurrentScanBufferID < scanAL.Count Then
            Dim scanobject As ScansData.ScanObject = CType(scanAL(gCurrentScanBufferID), ScansData.ScanObject)
            rawbytesarray = scanobject.m_RawBytes
            DebugLogWriteLineTS("NexScan: start buf=" & gCurrentScanBufferID, ETrace.eBreif)
            success = CAL_AckScanX(rawbytesarray, gScanTimeoutMs)
            DebugLogWriteLineTS("NexScan: end   buf=" & gCurrentScanBufferID, ETrace.eBreif)
            If success Then
                scanobject.UpdateFromBuffer(gCurrentScanBufferID, Now, CInt(gIntegTime), gNumToAverage)
                scanAL(gCurrentScanBufferID) = scanobject
                gRefreshIndices = True
            End If
        Else
            DebugLogWriteLine("NexScan: BufferID=" & gCurrentScanBufferID & " greater than allocation!", ETrace.eBreif)
        End If

        If gBeepOn Then gSoundPlayer.Play()

        Cursor.Current = System.Windows.Forms.Cursors.Default
        Return success
    End Function

    ''' <summary>
    ''' Buffer 0 holds the dark scan. A good scan is copied into the dark arrays, dark correction is
    ''' switched on (-1 is True), the buffer is optionally auto-saved, and it becomes the only
    ''' buffer marked for display before the chart tab is shown.
    ''' </summary>
    Public Sub DarkScan()
        Dim success As Boolean = False
        Dim rawbytesarray() As Byte
        Dim scanAL As Collections.ArrayList = gScanData.GetScansAL()
        Dim ix As Int32
        Dim wroteSuccessfully As Boolean = False

        If gBeepOn Then gSoundPlayer.Play()

        If gDetectorInited = False Then
            success = InitSpectrometer(CShort(gIntegTime), gNumToAverage, 0, 0, 10, 1, False)
            If success = False Then
                gMainForm.sbMain.Text = "Dark Scan detector initialization failed!"
                MsgBox("Dark Scan detector initialization failed! Try power cycling UniSpec.", MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "UniSpec")
                Exit Sub
            End If
        End If
        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

        ' scanAL(0) is used without a count check, so at least one buffer must exist.
        Dim scanobject As ScansData.ScanObject = CType(scanAL(0), ScansData.ScanObject)
        rawbytesarray = scanobject.m_RawBytes
        success = CAL_AckScanX(rawbytesarray, gScanTimeoutMs)
        If gBeepOn Then gSoundPlayer.Play()
        If success Then
            scanobject.UpdateFromBuffer(0, Now, CInt(gIntegTime), gNumToAverage)
            scanAL(0) = scanobject
            scanobject.CopyToDarkArrays()
            gDarkCorrectionOn = -1 'dark array is available so turn dark correction on
            gRefreshIndices = True
            If gAutoSaveOn Then
                gnSPCNum = 0
                ' gnSPCNum is reset before every auto-save. Column 4 of the buffer grid holds the
                ' saved file name, column 2 the Yes/No display flag.
                wroteSuccessfully = SaveBufToFile(0, scanobject, True)
                If wroteSuccessfully Then
                    'Cleared for saving
                    scanobject.mypFileName = gAutoSaveFilePath
                    scanAL(0) = scanobject
                    gMainForm.dgScanBuffers.Item(0, 4) = gstrNameOnly
                    gAutoSaveIndex = CShort(gAutoSaveIndex + 1)
                Else
                    'Set name to empty
                    gMainForm.dgScanBuffers.Item(0, 4) = ""
                    If gAutoScanningOn Then
                        'stop scanning if its on...very unlikely to happen at this point.
                        AutoScanOff()
                        MsgBox("AutoScan stopped due to error saving file for buffer ID=0 " &
                               " May be out of room in directory.", MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "UniSpec")
                    Else
                        MsgBox("Error saving file for scan. May be out of room in directory.", MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "UniSpec")
                    End If

                End If
            Else
                scanobject.mypFileName = ""
                scanAL(0) = scanobject
                gMainForm.dgScanBuffers.Item(0, 4) = ""
            End If
            ' All other Yes flags are turned to No so only the dark scan is drawn.
            gMainForm.dgScanBuffers.Item(0, 2) = "Yes"
            For ix = 1 To scanAL.Count - 1
                If gMainForm.dgScanBuffers.Item(ix, 2) = "Yes" Then
                    gMainForm.dgScanBuffers.Item(ix, 2) = "No"
                End If
            Next
            'Switch tab to show scan chart
            gMainForm.tcMain.SelectedIndex = eTabs.eGraph1
            'First refresh of chart puts dark into ChartAllArray altered in ChartDataArrays
            gMainForm.pbScanChart.Refresh()
            ' The status bar warning is shown every time; the message box appears only while
            ' gLowBatCount is below 2 and autoscan is off, and the counter grows only when a box
            ' is shown.
            If CDbl(scanobject.mypBattery) < 6.2 Then 'Low battery warning
                gMainForm.sbMain.Text = "Battery voltage below 6.2v. Recharging needed soon."
                If gLowBatCount < 2 Then
                    If gAutoScanningOn = False Then
                        MsgBox("Battery voltage below 6.2v. Recharging needed soon.", MsgBoxStyle.OkOnly + MsgBoxStyle.Information, "Unispec")
                        gLowBatCount = gLowBatCount + 1
                    End If
                End If
            End If
        Else
            gMainForm.sbMain.Text = "Dark Scan failed!"
            DebugLogWriteLineTS("*** dark scan failed, suggest user restart ***", ETrace.eBreif)
            If Not IsNothing(gswDebugLog) Then gswDebugLog.Flush()
            MsgBox("Please save unsaved scan buffers then restart Unispec application.", MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "UniSpec")
        End If

        Cursor.Current = System.Windows.Forms.Cursors.Default
    End Sub

    ''' <summary>
    ''' One scan step. Interactively, with gScanButtonTogglesAuto set, it only toggles autoscan.
    ''' Otherwise it moves to the next buffer, pulses the output trigger if configured, optionally
    ''' recomputes the integration time, scans, auto-saves and updates the display flags and chart.
    ''' </summary>
    Public Sub DoScanProfile(ByVal aInteractive As Boolean)
        Dim overlayCount As Int32 = -1
        Dim scanAL As Collections.ArrayList = gScanData.GetScansAL()
        Dim ix, icount As Int32
        Dim wroteSuccessfully As Boolean = False
        Dim scanobject As ScansData.ScanObject
        If aInteractive AndAlso gScanButtonTogglesAuto Then
            If gAutoScanningOn Then
                AutoScanOff()
            Else
                AutoScanOn()
            End If
        Else 'kick a single scan if not autoscanning
            ' The index is advanced before checking room; when full it is stepped back. Example:
            ' with 10 buffers, ID 9 becomes 10, fails the check and returns to 9.
            gCurrentScanBufferID = CShort(gCurrentScanBufferID + 1)
            If gCurrentScanBufferID >= scanAL.Count Then
                gMainForm.sbMain.Text = ""
                If gAutoScanningOn Then
                    'stop scanning if its on...
                    AutoScanOff()
                End If
                gMainForm.sbMain.Text += " No room for next scan. Please erase buffers."
                gCurrentScanBufferID = CShort(gCurrentScanBufferID - 1)
            Else
                ' For the pulse modes the line is first put at its idle level, low for
                ' eHighPulseScan and high for eLowPulseScan, so PulseOutputTrigger's pulse goes
                ' the intended way.
                Select Case gOutTriggerMode
                    Case EOutTrigger.eNone
                        'Do nothing
                    Case EOutTrigger.eHighPulseScan
                        If gOutTriggerLevel = 1 Then
                            SetOutputTrigger(False)
                        End If
                        PulseOutputTrigger(gOutTriggerPulseWidthMs)
                    Case EOutTrigger.eLowPulseScan
                        If gOutTriggerLevel = 0 Then
                            SetOutputTrigger(True)
                        End If
                        PulseOutputTrigger(gOutTriggerPulseWidthMs)
                End Select
                ' A failed auto integration ends the step before scanning, with the buffer index
                ' already advanced; DoAutoIntegrationTime has already shown its message.
                If gDoITOnScan Then
                    If DoAutoIntegrationTime() = False Then
                        If gAutoScanningOn Then
                            AutoScanOff()
                        End If
                        Exit Sub 'any error in autoIT is OK
                    End If
                End If
                If NextScan() Then 'Successful scan

                    scanobject = CType(scanAL(gCurrentScanBufferID), ScansData.ScanObject)

                    If gAutoSaveOn Then
                        gnSPCNum = 0
                        wroteSuccessfully = SaveBufToFile(gCurrentScanBufferID, scanobject, True)
                        If wroteSuccessfully Then
                            'Cleared for saving
                            scanobject.mypFileName = gAutoSaveFilePath
                            scanAL(gCurrentScanBufferID) = scanobject
                            gMainForm.dgScanBuffers.Item(gCurrentScanBufferID, 4) = gstrNameOnly
                            gAutoSaveIndex = CShort(gAutoSaveIndex + 1)
                        Else
                            'Set name to empty
                            gMainForm.dgScanBuffers.Item(gCurrentScanBufferID, 4) = ""
                            If gAutoScanningOn Then
                                'Save the paradigm by shutting off scanning
                                AutoScanOff()
                                MsgBox("AutoScan stopped due to error saving file for buffer ID=" & gCurrentScanBufferID, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "UniSpec")
                            End If

                        End If
                    Else
                        scanobject.mypFileName = ""
                        scanAL(gCurrentScanBufferID) = scanobject
                        gMainForm.dgScanBuffers.Item(gCurrentScanBufferID, 4) = ""
                    End If
                    ' With gDoNotOverlay only the new scan stays marked; otherwise up to eight
                    ' marked buffers are kept and, once a ninth is seen, the lowest-indexed marked
                    ' buffer is unmarked. Example: buffers 1 to 9 marked gives icount 9 at buffer
                    ' 9, and buffer 1 is turned off.
                    If gVisualizeScan Then

                        gMainForm.dgScanBuffers.Item(gCurrentScanBufferID, 2) = "Yes"
                        For ix = 0 To scanAL.Count - 1
                            If gDoNotOverlay Then
                                If (ix <> gCurrentScanBufferID And gMainForm.dgScanBuffers(ix, 2) = "Yes") Then
                                    gMainForm.dgScanBuffers.Item(ix, 2) = "No"
                                End If
                            Else
                                If gMainForm.dgScanBuffers(ix, 2) = "Yes" Then
                                    icount += 1
                                    If overlayCount = -1 Then
                                        overlayCount = ix
                                    End If
                                    If icount > 8 Then
                                        gMainForm.dgScanBuffers.Item(overlayCount, 2) = "No"
                                        Exit For
                                    End If
                                End If
                            End If
                        Next

                        gMainForm.pbScanChart.Refresh()
                        'Switch tab to show scan chart
                        gMainForm.tcMain.SelectedIndex = eTabs.eGraph1
                    End If

                    If gTransmitScan Then
                    End If
                    If CDbl(scanobject.mypBattery) < 6.2 Then 'Low battery warning
                        gMainForm.sbMain.Text = "Battery voltage below 6.2v. Recharging needed soon."
                        If gLowBatCount < 2 Then
                            If gAutoScanningOn = False Then
                                MsgBox("Battery voltage below 6.2v. Recharging needed soon.", MsgBoxStyle.OkOnly + MsgBoxStyle.Information, "Unispec")
                                gLowBatCount = gLowBatCount + 1
                            End If
                        End If
                    End If
                Else
                    ' The index stays advanced after a failure, so the next step uses the
                    ' following buffer.
                    gMainForm.sbMain.Text = ""
                    If gAutoScanningOn Then
                    End If
                    gMainForm.sbMain.Text = "SCAN FAILED for buffer ID=" & gCurrentScanBufferID
                    DebugLogWriteLineTS("DoScanProfile: scan failed, attempting to continue", ETrace.eBreif)
                    If Not IsNothing(gswDebugLog) Then gswDebugLog.Flush()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Resets the detector hardware by writing 0 and then, 1 s later, 1 to the GPI5: handle, then
    ''' waits 3 s before returning. Errors show a message box but do not stop InitSpectrometer.
    ''' </summary>
    Private Sub ResetDetectors()
        Dim wrotecount As Int32
        Dim UniRSTHandle As IntPtr
        Dim textbyte As Byte
        Dim ex As Exception
        Try
            UniRSTHandle = Bitsy.CreateFile("GPI5:", &HC0000000, 0, 0, 3, 0, 0)

            textbyte = 0
            Bitsy.WriteFile(UniRSTHandle, textbyte, 1, wrotecount, 0)
            Thread.Sleep(1000)
            textbyte = 1
            Bitsy.WriteFile(UniRSTHandle, textbyte, 1, wrotecount, 0)
            Bitsy.CloseHandle(UniRSTHandle)
            Thread.Sleep(3000)
        Catch ex
            MsgBox("Error reseting UniSpec detectors: " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Byte 8 drives the output high and 4 drives it low; gOutTriggerLevel records the level so
    ''' PulseOutputTrigger and DoScanProfile know the current state. The level is recorded before
    ''' the write, so it changes even if the write throws.
    ''' </summary>
    Public Sub SetOutputTrigger(ByVal aHigh As Boolean)
        Dim txtbuf(0) As Byte ' for Serial Port operations

        Try
            If aHigh Then
                txtbuf(0) = 8
                gOutTriggerLevel = 1
            Else
                txtbuf(0) = 4
                gOutTriggerLevel = 0
            End If
            SerialPort.Output = txtbuf
        Catch commEx As OpenNETCF.IO.Serial.CommPortException
            Dim logmsg As String
            logmsg = String.Format("SetOutputTrigger: OpenNETCF err={0}", commEx.Message)
            DebugLogWriteLine(logmsg, ETrace.eBreif)
        Catch ex As Exception
            DebugLogWriteLine(String.Format("SetOutputTrigger: err={0}", ex.Message), ETrace.eBreif)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Flips the line away from gOutTriggerLevel for aDurationMs and back, so the recorded level
    ''' remains true afterwards. Blocks the calling thread for the whole pulse.
    ''' </summary>
    Public Sub PulseOutputTrigger(ByVal aDurationMs As Int32)
        Dim txtbuf(0) As Byte ' for Serial Port operations

        Try
            If gOutTriggerLevel = 1 Then
                txtbuf(0) = 4
                SerialPort.Output = txtbuf
                Thread.Sleep(aDurationMs)
                txtbuf(0) = 8
                SerialPort.Output = txtbuf
            Else
                txtbuf(0) = 8
                SerialPort.Output = txtbuf
                Thread.Sleep(aDurationMs)
                txtbuf(0) = 4
                SerialPort.Output = txtbuf
            End If
        Catch commEx As OpenNETCF.IO.Serial.CommPortException
            Dim logmsg As String
            logmsg = String.Format("PulseOutputTrigger: OpenNETCF err={0}", commEx.Message)
            DebugLogWriteLine(logmsg, ETrace.eBreif)
        Catch ex As Exception
            DebugLogWriteLine(String.Format("PulseOutputTrigger: err={0}", ex.Message), ETrace.eBreif)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Sets 40 ms with one average, takes a probe scan, and scales 40 ms by the smaller of two
    ''' integer multipliers, one per data row, each vASE divided by that row's peak. The result is
    ''' clamped to 40 to 10000, averages are capped at 40000 ms total, and the parameters are sent.
    ''' Any failure asks the user to power cycle.
    ''' </summary>
    Public Function DoAutoIntegrationTime() As Boolean
        Dim CalcIntTimeLow As Int32
        Dim CalcIntTimeHigh As Int32
        Dim success As Boolean
        Dim vASE As Int32
        Dim templowval As Int32
        Dim temphighval As Int32
        Dim ix As Int32
        Dim scanINTEGRATIONTIME As Int32
        Dim scanobject As ScansData.ScanObject = New ScansData.ScanObject(2000, "Data", Nothing, Nothing, 0, 0, 0, 0, 0, 0, 0, 0)
        success = False
        ' Target count: gITLevel percent of 65535, e.g. 80 gives 52428.
        vASE = CInt(65535 * (gITLevel / 100))  'Auto exposure value in adc count
        CalcIntTimeLow = 1
        CalcIntTimeHigh = 1
        scanINTEGRATIONTIME = 40 'shortest possible exposure time in ms for one averaging
        DebugLogWriteLineTS("DoAutoIntegrationTime: func started", ETrace.eVerbose)
        If gDetectorInited Then
            success = SendScanParameters(CShort(scanINTEGRATIONTIME), 1, 0, 0, 10, 1)
            If success = False Then
                gMainForm.sbMain.Text = "Setting integration to 4ms failed!"
            End If
        Else
            success = InitSpectrometer(CShort(scanINTEGRATIONTIME), 1, 0, 0, 10, 1, False)
            If success = False Then
                gMainForm.sbMain.Text = "Detector initialization FAILED!"
            End If
        End If
        If success Then
            success = CAL_AckScanX(scanobject.m_RawBytes, gScanTimeoutMs)
            If success = False Then
                gMainForm.sbMain.Text = "AutoIntegration scan failed!"
            End If
        End If
        If success Then
            scanobject.CopyToSpectraArrays(20, False)
            templowval = CInt(DataArray(10, 0))
            temphighval = CInt(DataArray(10, 0))
            For ix = 0 To Spectra(20).NumPoints - 1
                If DataArray(10, ix) < templowval Then templowval = CInt(DataArray(10, ix))
                If DataArray(10, ix) > temphighval Then temphighval = CInt(DataArray(10, ix))
            Next
            ' A flat row (min equals max) leaves its multiplier at 1. Example: peak 6000 gives
            ' CInt(52428/6000) = CInt(8.74) = 9.
            If templowval <> temphighval Then
                CalcIntTimeLow = CInt(vASE / temphighval)
            End If
            templowval = CInt(DataArray(20, 0))
            temphighval = CInt(DataArray(20, 0))
            For ix = 0 To Spectra(20).NumPoints - 1
                If DataArray(20, ix) < templowval Then templowval = CInt(DataArray(20, ix))
                If DataArray(20, ix) > temphighval Then temphighval = CInt(DataArray(20, ix))
            Next
            If templowval <> temphighval Then
                CalcIntTimeHigh = CInt(vASE / temphighval)
            End If
            ' The smaller multiplier wins, so the channel with the higher peak sets the time.
            If CalcIntTimeLow < CalcIntTimeHigh Then
                ' Example: row peaks 6000 and 12000 give multipliers 9 and 4, so the time is 40 *
                ' 4 = 160 ms. Unlike AutoSetIntegration there is no rounding to 100 ms steps.
                gIntegTime = CInt(scanINTEGRATIONTIME * CalcIntTimeLow)
            Else
                gIntegTime = CInt(scanINTEGRATIONTIME * CalcIntTimeHigh)
            End If
            If gIntegTime > 10000 Then
                gIntegTime = 10000
            End If
            If gIntegTime < 40 Then
                gIntegTime = 40
            End If
            ' Same cap as SetRequestedScanParams; gNumToAverage is kept from before the probe,
            ' which ran with one average.
            If gNumToAverage * gIntegTime > 40000 Then
                gNumToAverage = CShort(40000 / gIntegTime)
            End If
            success = SendScanParameters(CShort(gIntegTime), gNumToAverage, gIntensity, 0, 10, 1)
            If success = False Then
                gMainForm.sbMain.Text = "Setting new integration time failed!"
            End If
        End If
        If success Then
            DebugLogWriteLineTS("DoAutoIntegrationTime: func completed", ETrace.eVerbose)
        Else
            DebugLogWriteLineTS("DoAutoIntTime: failed. Having user restart", ETrace.eBreif)
            If Not IsNothing(gswDebugLog) Then gswDebugLog.Flush()
            MsgBox("Please save unsaved scan buffers, then power cycle UniSpec",
                       MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "UniSpec")
        End If
        Return success
    End Function

    ''' <summary>
    ''' Bridges COM1: to the instrument port at 115200: bytes read on either side are written to the
    ''' other by the two PassThru handlers. The module's normal receive handler is detached, so
    ''' pComArrayList gets nothing while pass-through is on.
    ''' </summary>
    Public Sub EnablePassThru()
        Dim logmsg As String
        Try
            If IsNothing(SerialPortExternal) = False Then
                RemoveHandler SerialPortExternal.DataReceived, AddressOf PassThru_DataReceivedExternal
                If SerialPortExternal.IsOpen Then
                    SerialPortExternal.Close()
                End If
                SerialPortExternal.Dispose()
                SerialPortExternal = Nothing
                ' Waits 4 s after disposing the old external port before opening a new one on the
                ' same name.
                Threading.Thread.Sleep(4000)
            End If
            SerialPortExternal = New OpenNETCF.IO.Serial.Port("COM1:")
            If IsNothing(SerialPortExternal) = False Then
                With SerialPortExternal
                    .RThreshold = 1
                    .InputLen = 0
                    .SThreshold = 0
                    .Settings.BaudRate = BaudRates.CBR_115200
                    .Settings.ByteSize = 8
                    .Settings.Parity = 0
                    .Settings.StopBits = 0
                    AddHandler .DataReceived, AddressOf PassThru_DataReceivedExternal
                    .Open()
                    System.Threading.Thread.sleep(1)
                End With
                With SerialPort
                    ' Removing before adding keeps exactly one PassThru_DataReceivedInternal
                    ' attached even if this runs twice; RemoveHandler of a handler that is not
                    ' attached does nothing.
                    RemoveHandler .DataReceived, AddressOf SerialPort_DataReceived 'detach
                    RemoveHandler .DataReceived, AddressOf PassThru_DataReceivedInternal
                    AddHandler .DataReceived, AddressOf PassThru_DataReceivedInternal ' attach
                End With
            Else
                logmsg = "Could not create external port, may already be in use."
                DebugLogWriteLine(logmsg, ETrace.eBreif)
                MsgBox(logmsg)
            End If
        Catch commEx As OpenNETCF.IO.Serial.CommPortException
            logmsg = String.Format("EnablePassThru: Serial port err={0}", commEx.Message)
            DebugLogWriteLine(logmsg, ETrace.eBreif)
        Catch ex As Exception
            logmsg = String.Format("EnablePassThru: Serial port err={0}", ex.Message)
            DebugLogWriteLine(logmsg, ETrace.eBreif)
        End Try
    End Sub

    ''' <summary>
    ''' Restores SerialPort_DataReceived on the instrument port, then closes and disposes both ports
    ''' and sets them to Nothing. SerialPort must be rebuilt by SetDefCommParams before the next
    ''' use; the CAL_* scan routines do that only while gDetectorInited is False.
    ''' </summary>
    Public Sub DisablePassThru()

        Dim logmsg As String
        Try
            Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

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
            logmsg = String.Format("DisablePassThru: Serial port err={0}", commEx.Message)
            DebugLogWriteLine(logmsg, ETrace.eBreif)
        Catch ex As Exception
            logmsg = String.Format("DisablePassThru: Serial port err={0}", ex.Message)
            DebugLogWriteLine(logmsg, ETrace.eBreif)
        End Try
    End Sub

    ''' <summary>
    ''' Copies whatever the instrument port received to the external port as one array.
    ''' </summary>
    Private Sub PassThru_DataReceivedInternal()
        Dim bArray As Byte()
        Dim logmsg As String
        Try
            bArray = SerialPort.Input
            SerialPortExternal.Output = bArray
        Catch commEx As OpenNETCF.IO.Serial.CommPortException
            logmsg = String.Format("{0} PassthruInternal: Serial port err={1}", Now, commEx.Message)
            DebugLogWriteLine(logmsg, ETrace.eBreif)
        Catch ex As Exception
            logmsg = String.Format("PassthruInternal: err={0}", Err.Description)
            DebugLogWriteLine(logmsg, ETrace.eBreif)
        End Try
    End Sub
    ''' <summary>
    ''' Reverse direction: external input goes straight to the instrument port.
    ''' </summary>
    Private Sub PassThru_DataReceivedExternal()
        Dim bArray As Byte()
        Dim logmsg As String
        Try
            bArray = SerialPortExternal.Input
            SerialPort.Output = bArray
        Catch commEx As OpenNETCF.IO.Serial.CommPortException
            logmsg = String.Format("{0} PassthruExt: Serial port err={1}", Now, commEx.Message)
            DebugLogWriteLine(logmsg, ETrace.eBreif)
        Catch ex As Exception
            logmsg = String.Format("PassthruExt: err={0}", Err.Description)
            DebugLogWriteLine(logmsg, ETrace.eBreif)
        End Try

    End Sub
    ''' <summary>
    ''' Reopens COM1: at 4800 for GPS sentences, attaching only GPS_DataReceivedExternal, and
    ''' enables TimerAltSerial.
    ''' </summary>
    Public Sub EnableGPSCom()
        Dim logmsg As String
        Try
            If IsNothing(SerialPortExternal) = False Then
                RemoveHandler SerialPortExternal.DataReceived, AddressOf PassThru_DataReceivedExternal
                RemoveHandler SerialPortExternal.DataReceived, AddressOf GPS_DataReceivedExternal
                If SerialPortExternal.IsOpen Then
                    SerialPortExternal.Close()
                End If
                SerialPortExternal.Dispose()
                SerialPortExternal = Nothing
                Threading.Thread.Sleep(4000)
            End If
            SerialPortExternal = New OpenNETCF.IO.Serial.Port("COM1:")
            If IsNothing(SerialPortExternal) = False Then
                With SerialPortExternal
                    .RThreshold = 1
                    .InputLen = 0
                    .SThreshold = 0
                    .Settings.BaudRate = 4800
                    .Settings.ByteSize = 8
                    .Settings.Parity = 0
                    .Settings.StopBits = 0
                    AddHandler .DataReceived, AddressOf GPS_DataReceivedExternal
                    .Open()
                    System.Threading.Thread.sleep(1)
                    gMainForm.TimerAltSerial.Enabled = True
                End With
            Else
                logmsg = "Could not create external port, may already be in use."
                DebugLogWriteLine(logmsg, ETrace.eBreif)
                MsgBox(logmsg)
            End If
        Catch commEx As OpenNETCF.IO.Serial.CommPortException
            logmsg = String.Format("EnableGPSCom: Serial port err={0}", commEx.Message)
            DebugLogWriteLine(logmsg, ETrace.eBreif)
        Catch ex As Exception
            logmsg = String.Format("EnableGPSCom: Serial port err={0}", ex.Message)
            DebugLogWriteLine(logmsg, ETrace.eBreif)
        End Try
    End Sub

    ''' <summary>
    ''' Detaches both possible external handlers, disposes the port, stops TimerAltSerial and resets
    ''' the position strings to Ukn.
    ''' </summary>
    Public Sub DisableGPS()

        Dim logmsg As String
        Try
            Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

            With SerialPortExternal
                RemoveHandler .DataReceived, AddressOf PassThru_DataReceivedExternal
                RemoveHandler .DataReceived, AddressOf GPS_DataReceivedExternal
                .Close()
            End With
            SerialPortExternal.Dispose()
            SerialPortExternal = Nothing
            System.Threading.Thread.Sleep(10)
            Cursor.Current = System.Windows.Forms.Cursors.Default
            gMainForm.TimerAltSerial.Enabled = False
            gMainForm.sbMain.Text = "GPS disabled"
            gstrLat = "Ukn"
            gstrLon = "Ukn"
            gstrAlt = "Ukn"
        Catch commEx As OpenNETCF.IO.Serial.CommPortException
            logmsg = String.Format("DisableGPS: Serial port err={0}", commEx.Message)
            DebugLogWriteLine(logmsg, ETrace.eBreif)
        Catch ex As Exception
            logmsg = String.Format("DisableGPS: Serial port err={0}", ex.Message)
            DebugLogWriteLine(logmsg, ETrace.eBreif)
        End Try
    End Sub


    ''' <summary>
    ''' Reassembles lines from arbitrary chunks: text is appended to strLineBuffer, each complete
    ''' line through its LF is validated and parsed, and any unfinished tail is kept for the next
    ''' event.
    ''' </summary>
    Private Sub GPS_DataReceivedExternal()
        Dim logmsg As String
        Try
            Dim bArray As Byte() = SerialPortExternal.Input
            ' Static, so the partial line survives between events; it is shared by every call.
            Static strLineBuffer As String = ""
            Dim ix As Integer
            Dim lf As Char
            Dim startIx As Integer = 0
            ix = 0
            lf = vbLf
            Dim strIn As String = System.Text.Encoding.ASCII.GetString(bArray, 0, bArray.Length)
            strLineBuffer += strIn
            Do
                ' Example: if the buffer holds one full line and the start of another, the first
                ' pass extracts the line through its LF, the second finds no LF and keeps only the
                ' unfinished text.
                ix = strLineBuffer.IndexOf(lf, startIx)
                If ix = -1 Then
                    If startIx > 0 Then
                        strLineBuffer = strLineBuffer.Substring(startIx)
                    End If
                Else
                    Dim strLine As String = strLineBuffer.Substring(startIx, ix - startIx + 1)
                    If IsValidNmea(strLine) Then
                        ParseNmea(strLine)
                    End If
                    startIx = ix + 1
                End If
            Loop While Not (ix = -1) And startIx < strLineBuffer.Length
            ' When the last character consumed was an LF, everything was used and the buffer is
            ' emptied.
            If startIx >= strLineBuffer.Length Then
                strLineBuffer = ""
            End If
        Catch commEx As OpenNETCF.IO.Serial.CommPortException
            logmsg = String.Format("{0} GPS: Serial port err={1}", Now, commEx.Message)
            DebugLogWriteLine(logmsg, ETrace.eBreif)
        Catch ex As Exception
            logmsg = String.Format("GPS: err={0}", Err.Description)
            DebugLogWriteLine(logmsg, ETrace.eBreif)
        End Try
    End Sub

    ''' <summary>
    ''' A string shorter than five characters, or an empty one, is not valid.
    ''' </summary>
    Private Function IsValidNmea(ByVal aStr As String) As Boolean
        Dim answer As Boolean = True
        ' Expects the line as received, with two characters (the CR LF ending) after the checksum,
        ' so the * sits five characters from the end and the two hex digits four and three from
        ' the end.
        If aStr.Length >= 5 AndAlso aStr(0) = "$"c Then
            If aStr(aStr.Length - 5) = "*"c Then 'Possible NMEA
                'Check sum test
                Dim bArray As Byte() = System.Text.Encoding.Default.GetBytes(aStr.ToCharArray())
                Dim bXor As Integer = 0
                ' XOR of every character between $ and *. Example: $AB*03 plus CR LF has length 8,
                ' so * is at index 3; A (0x41) XOR B (0x42) is 0x03, formatted as 03, matching the
                ' digits at index 4.
                For ix As Integer = 1 To aStr.Length - 6
                    bXor = bXor Xor bArray(ix)
                Next
                Dim str As String = String.Format("{0:X2}", bXor)
                Dim chksum As String = aStr.Substring(aStr.Length - 4, 2)
                If chksum.ToUpper() = str Then
                    'its valid
                    answer = True
                Else
                    answer = False
                End If
            Else
                answer = False
            End If
        Else
            answer = False
        End If
        Return answer
    End Function

    Private Sub ParseNmea(ByVal aNmea As String)
        Dim strCommaDelimLineArray() As String = aNmea.Split(","c)
        Try
            Select Case strCommaDelimLineArray(0)
                Case "$GPRMC"
                    ' RMC sentence: latitude and longitude, each value joined with its hemisphere
                    ' letter, are taken only when field 2 is A. Missing fields throw, and the
                    ' empty Catch drops the sentence.
                    If strCommaDelimLineArray(2) = "A" Then
                        gstrLat = strCommaDelimLineArray(3) & strCommaDelimLineArray(4)
                        gstrLon = strCommaDelimLineArray(5) & strCommaDelimLineArray(6)
                    End If
                Case "$GPGGA"
                ' Altitude from field 1 with ft appended, or Undetermined when empty; GGA
                ' sentences are accepted but ignored.
                Case "$PGRMZ"
                    If strCommaDelimLineArray(1).Length = 0 Then
                        gstrAlt = "Undetermined"
                    Else
                        gstrAlt = strCommaDelimLineArray(1) & "ft"
                    End If
            End Select
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Standalone relay that returns only by exception: it opens COM1: at 115200, detaches the
    ''' instrument port's receive handler, and polls both ports. On byte 2 from the external side it
    ''' forwards the request and relays 16 bunches of 66 bytes, waiting for byte 5 from the external
    ''' side before forwarding it after each bunch. Any other start byte is ignored.
    ''' </summary>
    Public Sub LoopingPassThru()
        Dim bArray As Byte()
        Dim databuf(65) As Byte
        Dim ix, jx, nx As Int32
        Dim ttemp() As Byte
        Dim logmsg As String

        Try
            SerialPortExternal = New OpenNETCF.IO.Serial.Port("COM1:")

            With SerialPortExternal
                ' InputLen 1 makes each Input return one byte, and both ports are polled through
                ' InBufferCount rather than through receive events.
                .RThreshold = 0
                .InputLen = 1
                .SThreshold = 0
                .Settings.BaudRate = BaudRates.CBR_115200
                .Settings.ByteSize = 8
                .Settings.Parity = 0
                .Settings.StopBits = 0
                .Open()
                Thread.Sleep(1)
            End With

            With SerialPort
                .RThreshold = 0
                .InputLen = 1
                RemoveHandler .DataReceived, AddressOf SerialPort_DataReceived
            End With

            Do While 1
                Do While SerialPortExternal.InBufferCount <= 0
                    Thread.Sleep(2)
                Loop
                bArray = SerialPortExternal.Input
                If bArray(0) = 2 Then 'start scan
                    nx = Environment.TickCount
                    SerialPort.Output = bArray
                    For ix = 0 To 15
                        jx = 0
                        ' Reads the instrument port one byte per check, sleeping 2 ms between
                        ' checks, until 66 are in databuf.
                        Do Until jx = 66
                            Thread.Sleep(2)
                            If SerialPort.InBufferCount > 0 Then
                                ttemp = SerialPort.Input
                                databuf(jx) = ttemp(0)
                                jx = jx + 1
                            End If
                        Loop
                        SerialPortExternal.Output = databuf
                        ' Bytes other than 5 from the external side are dropped here.
                        Do While 1
                            Do While SerialPortExternal.InBufferCount <= 0
                                Thread.Sleep(2)
                            Loop
                            bArray = SerialPortExternal.Input
                            If bArray(0) = 5 Then
                                SerialPort.Output = bArray
                                Exit Do
                            End If
                        Loop
                    Next
                    DebugLogWriteLineTS("Scan took " & Environment.TickCount - nx, ETrace.eNone)
                End If
            Loop

        Catch commEx As OpenNETCF.IO.Serial.CommPortException
            logmsg = String.Format("EnablePassThru: Serial port err={0}", commEx.Message)
            DebugLogWriteLine(logmsg, ETrace.eBreif)
        Catch ex As Exception
            logmsg = String.Format("EnablePassThru: Serial port err={0}", ex.Message)
            DebugLogWriteLine(logmsg, ETrace.eBreif)
        End Try
    End Sub

End Module
End Namespace
