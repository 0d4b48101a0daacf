' Stand-in for the OpenNETCF.IO.Serial library of the handheld (its serial Port class).
' A real serial line cannot be had here, so each "COMn:" port carries its bytes over a TCP
' connection on this machine: the environment variable named after the port (COM2 for "COM2:")
' holds host:port. A port whose peer does not answer opens like a port with no cable: what is
' written is lost and nothing arrives.
Imports System.Net.Sockets
Imports System.Threading

Namespace OpenNETCF.IO.Serial

    Public Enum BaudRates
        CBR_110 = 110
        CBR_300 = 300
        CBR_600 = 600
        CBR_1200 = 1200
        CBR_2400 = 2400
        CBR_4800 = 4800
        CBR_9600 = 9600
        CBR_14400 = 14400
        CBR_19200 = 19200
        CBR_38400 = 38400
        CBR_56000 = 56000
        CBR_57600 = 57600
        CBR_115200 = 115200
    End Enum

    Public Enum Parity
        none = 0
        odd = 1
        even = 2
        mark = 3
        space = 4
    End Enum

    Public Enum StopBits
        one = 0
        onePointFive = 1
        two = 2
    End Enum

    Public Class CommPortException
        Inherits Exception
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class DetailedPortSettings
        Public BaudRate As BaudRates = BaudRates.CBR_9600
        Public ByteSize As Byte = 8
        Public Parity As Parity = Parity.none
        Public StopBits As StopBits = StopBits.one
    End Class

    Public Class Port
        Implements IDisposable

        Public Event DataReceived()
        Public Event OnError(ByVal Description As String)

        ''' <summary>
        ''' These settings are only stored, and bytes cross the TCP connection unchanged. The
        ''' library's port applies baud rate, byte size, parity and stop bits to the serial line
        ''' when it opens.
        ''' </summary>
        Public Settings As New DetailedPortSettings
        Public RThreshold As Integer = 1
        Public SThreshold As Integer = 1
        Public InputLen As Integer = 0

        Private ReadOnly myName As String
        Private myOpen As Boolean
        Private myClient As TcpClient
        Private myReader As Thread
        Private ReadOnly myBuffer As New List(Of Byte)

        Public Sub New(ByVal PortName As String)
            myName = PortName.TrimEnd(":"c).ToUpperInvariant()
        End Sub

        ''' <summary>True while a peer is on the line.</summary>
        Friend ReadOnly Property Connected() As Boolean
            Get
                Return myClient IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property IsOpen() As Boolean
            Get
                Return myOpen
            End Get
        End Property

        Public Function Open() As Boolean
            If myOpen Then Return True
            Dim target As String = Environment.GetEnvironmentVariable(myName)
            If String.IsNullOrEmpty(target) Then
                Throw New CommPortException("No setting " & myName & " (host:port) for this port")
            End If
            Dim parts() As String = target.Split(":"c)
            SyncLock myBuffer
                myBuffer.Clear()
            End SyncLock
            Try
                myClient = New TcpClient()
                myClient.NoDelay = True
                myClient.Connect(parts(0), CInt(parts(1)))
                Dim client As TcpClient = myClient
                myReader = New Thread(Sub() ReadLoop(client))
                myReader.IsBackground = True
                myReader.Start()
            Catch ex As SocketException
                myClient = Nothing ' nothing attached to the line
            End Try
            myOpen = True
            Return True
        End Function

        Private Sub ReadLoop(ByVal client As TcpClient)
            Dim chunk(4095) As Byte
            Try
                Dim stream As NetworkStream = client.GetStream()
                Do
                    Dim n As Integer = stream.Read(chunk, 0, chunk.Length)
                    If n <= 0 Then Exit Do
                    SyncLock myBuffer
                        For i As Integer = 0 To n - 1
                            myBuffer.Add(chunk(i))
                        Next
                    End SyncLock
                    ' The event fires after each read that brings any bytes, as long as RThreshold
                    ' is above zero. The library's port raises it only once RThreshold bytes wait
                    ' in its buffer.
                    If RThreshold > 0 Then RaiseEvent DataReceived()
                Loop
            Catch ex As Exception
                If myOpen AndAlso client Is myClient Then RaiseEvent OnError(ex.Message)
            End Try
        End Sub

        Public Function Close() As Boolean
            If Not myOpen Then Return False
            myOpen = False
            If myClient IsNot Nothing Then
                myClient.Close()
                If myReader IsNot Nothing AndAlso myReader IsNot Thread.CurrentThread Then myReader.Join(1000)
                myClient = Nothing
            End If
            Return True
        End Function

        Public WriteOnly Property Output() As Byte()
            Set(ByVal value As Byte())
                If Not myOpen Then Throw New CommPortException("Port " & myName & " is not open")
                If myClient Is Nothing OrElse value Is Nothing OrElse value.Length = 0 Then Return
                Try
                    myClient.GetStream().Write(value, 0, value.Length)
                Catch ex As Exception
                    RaiseEvent OnError(ex.Message)
                    Throw New CommPortException(ex.Message)
                End Try
            End Set
        End Property

        ''' <summary>The buffered bytes (all of them when InputLen is 0); Nothing on a closed port.</summary>
        Public ReadOnly Property Input() As Byte()
            Get
                If Not myOpen Then Return Nothing
                SyncLock myBuffer
                    Dim count As Integer = myBuffer.Count
                    If InputLen > 0 AndAlso InputLen < count Then count = InputLen
                    Dim result() As Byte = myBuffer.GetRange(0, count).ToArray()
                    myBuffer.RemoveRange(0, count)
                    Return result
                End SyncLock
            End Get
        End Property

        Public ReadOnly Property InBufferCount() As Integer
            Get
                SyncLock myBuffer
                    Return myBuffer.Count
                End SyncLock
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class
End Namespace
