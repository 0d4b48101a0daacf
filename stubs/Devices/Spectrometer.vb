' Stand-in for the dual-channel spectrometer (a device that can't be had here). It listens on a
' TCP port of this machine, where the serial Port stand-in connects for the program's COMn port,
' and answers the program's own protocol: attention, baud change, firmware load with echo, jump,
' start, channel select, scan parameters, scans sent in 16 acknowledged blocks and the output
' trigger. Its counts come from a simple model: dark level + illumination x spectral shape x
' integration time, with channel B a reflectance curve times channel A.
Imports System.Net.Sockets
Imports System.Threading

Namespace Devices
    Public Class Spectrometer
        Inherits TcpDevice

        Public Const Pixels As Integer = 256
        Public Const DarkLevel As Integer = 1000
        ''' <summary>Counts per 0.1 ms of integration at the top of the spectral shape.</summary>
        Public Const Illumination As Double = 15
        ''' <summary>Raw housekeeping words in channel B pixels 248-253: battery, aux 1-4, temperature.</summary>
        Public Shared ReadOnly Housekeeping As Integer() = {759, 11, 22, 33, 44, 102}

        ' What the device received, one line each, oldest first; read through LogLines.
        Private ReadOnly myLog As New List(Of String)
        ''' <summary>True while the sensor is covered: scans return only the dark level.</summary>
        Public Covered As Boolean
        Public IntegrationTime As Integer = 2000
        Public NumberToAverage As Integer = 1
        Public TriggerHigh As Boolean

        Private myClient As TcpClient
        Private ReadOnly myLock As New Object
        Private ReadOnly myRandom As New Random(1)
        ' Parser state, kept across reconnections as the device keeps it across baud changes.
        Private myEscape As Boolean
        Private myLoading As Boolean
        Private myAttention As Integer
        Private myBaudNext As Boolean
        Private myParams As List(Of Byte)
        Private myBlocks As Byte()()
        Private myBlock As Integer = -1

        Public Sub New(ByVal port As Integer)
            MyBase.New(port)
        End Sub

        Public Overrides Sub [Stop]()
            MyBase.Stop()
            SyncLock myLock
                If myClient IsNot Nothing Then myClient.Close()
            End SyncLock
        End Sub

        Public Function LogLines() As String()
            SyncLock myLog
                Return myLog.ToArray()
            End SyncLock
        End Function

        Public Function LogText() As String
            Return String.Join(vbLf, LogLines())
        End Function

        Private Sub Note(ByVal line As String)
            SyncLock myLog
                myLog.Add(line)
            End SyncLock
            Console.WriteLine("spectrometer: " & line)
        End Sub

        ''' <summary>A reopened port replaces the old connection, as one serial line would.</summary>
        Protected Overrides Sub Accepted(ByVal client As TcpClient)
            SyncLock myLock
                If myClient IsNot Nothing Then myClient.Close()
                myClient = client
            End SyncLock
        End Sub

        Protected Overrides Sub Serve(ByVal client As TcpClient)
            Try
                Dim stream As NetworkStream = client.GetStream()
                Do
                    Dim b As Integer = stream.ReadByte()
                    If b < 0 Then Exit Do
                    SyncLock myLock
                        Receive(CByte(b), stream)
                    End SyncLock
                Loop
            Catch ex As IO.IOException
            Catch ex As ObjectDisposedException
            End Try
        End Sub

        Private Sub Receive(ByVal b As Byte, ByVal stream As NetworkStream)
            If myParams IsNot Nothing Then
                myParams.Add(b)
                If myParams.Count = 12 Then ApplyParameters()
                Return
            End If
            If myBaudNext Then
                myBaudNext = False
                Note("baud change code " & ChrW(b))
                Return
            End If
            If myAttention > 0 Then
                ' ESC R is followed by FF ESC R; the reply comes once the whole sequence is in.
                Dim expected As Byte() = {&HFF, &H1B, &H52}
                If b = expected(myAttention - 1) Then
                    myAttention += 1
                    If myAttention = 4 Then
                        myAttention = 0
                        Note("attention")
                        Send(stream, Text.Encoding.ASCII.GetBytes("01.01" & vbCrLf))
                    End If
                    Return
                End If
                myAttention = 0
            End If
            If myEscape Then
                myEscape = False
                Select Case ChrW(b)
                    Case "R"c
                        myAttention = 1
                    Case "B"c
                        myBaudNext = True
                    Case "L"c
                        myLoading = True
                        Note("load firmware")
                    Case "J"c
                        Note("jump")
                        Send(stream, New Byte() {AscW(")"c)})
                End Select
                Return
            End If
            If b = &H1B Then
                myEscape = True
                myLoading = False
                Return
            End If
            If myLoading Then
                Send(stream, New Byte() {b})
                Return
            End If
            If myBlock >= 0 Then
                If b = 5 Then
                    myBlock += 1
                    If myBlock < 16 Then Send(stream, myBlocks(myBlock)) Else myBlock = -1
                    Return
                ElseIf b = 6 Then
                    Note("nak, block " & myBlock & " sent again")
                    Send(stream, myBlocks(myBlock))
                    Return
                End If
                myBlock = -1
            End If
            Select Case b
                Case 1
                    Send(stream, New Byte() {1})
                    myParams = New List(Of Byte)
                Case 2
                    Scan()
                    myBlock = 0
                    Send(stream, myBlocks(0))
                Case 4, 8
                    TriggerHigh = (b = 8)
                    Note(String.Format("trigger {0} at {1:HH:mm:ss.fff}", If(TriggerHigh, "high", "low"), DateTime.Now))
                Case AscW("S"c)
                    Note("start")
                Case AscW("Y"c)
                    Note("select channel B")
                Case AscW("Z"c)
                    Note("end of init")
            End Select
        End Sub

        Private Sub ApplyParameters()
            Dim words(5) As Integer
            For i As Integer = 0 To 5
                words(i) = myParams(2 * i) * 256 + myParams(2 * i + 1)
            Next
            myParams = Nothing
            IntegrationTime = Math.Max(1, words(0))
            NumberToAverage = Math.Max(1, words(1))
            Note(String.Format("parameters IT={0} SPA={1} intensity={2} scan={3} interval={4} reset={5}", words(0), words(1), words(2), words(3), words(4), words(5)))
        End Sub

        ''' <summary>The smooth spectral shape of the light source at a pixel, 0 to 1.</summary>
        Public Shared Function Shape(ByVal pixel As Integer) As Double
            Return Math.Exp(-((pixel - 120) / 70.0) ^ 2)
        End Function

        ''' <summary>The target's reflectance at a pixel: low in the visible, high past the red edge.</summary>
        Public Shared Function Reflectance(ByVal pixel As Integer) As Double
            Return 0.05 + 0.45 / (1 + Math.Exp(-(pixel - 130) / 6.0))
        End Function

        ''' <summary>Exposes, averages and packs one scan into 16 blocks of 66 bytes.</summary>
        Private Sub Scan()
            Note(String.Format("scan IT={0} SPA={1}{2}", IntegrationTime, NumberToAverage, If(Covered, " covered", "")))
            Thread.Sleep(Math.Min(1000, IntegrationTime * NumberToAverage \ 10))
            Dim counts(1, Pixels - 1) As Integer
            For channel As Integer = 0 To 1
                For pixel As Integer = 0 To Pixels - 1
                    Dim signal As Double = If(Covered, 0, Illumination * Shape(pixel) * IntegrationTime)
                    If channel = 1 Then signal *= Reflectance(pixel)
                    Dim sum As Double = 0
                    For k As Integer = 1 To NumberToAverage
                        sum += DarkLevel + signal + myRandom.Next(-20, 21)
                    Next
                    counts(channel, pixel) = CInt(Math.Max(0, Math.Min(65535, sum / NumberToAverage)))
                Next
            Next
            For i As Integer = 0 To Housekeeping.Length - 1
                counts(1, 248 + i) = Housekeeping(i)
            Next
            myBlocks = New Byte(15)() {}
            For block As Integer = 0 To 15
                myBlocks(block) = New Byte(65) {}
                For i As Integer = 0 To 31
                    Dim value As Integer = counts(block \ 8, (block Mod 8) * 32 + i)
                    myBlocks(block)(2 * i) = CByte(value \ 256)
                    myBlocks(block)(2 * i + 1) = CByte(value Mod 256)
                Next
            Next
        End Sub

        Private Shared Sub Send(ByVal stream As NetworkStream, ByVal bytes As Byte())
            stream.Write(bytes, 0, bytes.Length)
        End Sub
    End Class
End Namespace
