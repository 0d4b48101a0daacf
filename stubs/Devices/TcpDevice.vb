' The part that both device stand-ins share: a listener on a TCP port of this machine (where
' the serial Port stand-in connects) that hands each connection to the device on its own thread.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Namespace Devices
    Public MustInherit Class TcpDevice
        Private ReadOnly myListener As TcpListener

        Protected Sub New(ByVal port As Integer)
            myListener = New TcpListener(IPAddress.Loopback, port)
            myListener.Start()
            Dim accepter As New Thread(AddressOf AcceptLoop)
            accepter.IsBackground = True
            accepter.Start()
        End Sub

        Public ReadOnly Property Port() As Integer
            Get
                Return CType(myListener.LocalEndpoint, IPEndPoint).Port
            End Get
        End Property

        Public Overridable Sub [Stop]()
            myListener.Stop()
        End Sub

        ''' <summary>Called for each new connection, before its thread runs Serve.</summary>
        Protected Overridable Sub Accepted(ByVal client As TcpClient)
        End Sub

        ''' <summary>Talks to one connection until it ends.</summary>
        Protected MustOverride Sub Serve(ByVal client As TcpClient)

        Private Sub AcceptLoop()
            Try
                Do
                    Dim client As TcpClient = myListener.AcceptTcpClient()
                    client.NoDelay = True
                    Accepted(client)
                    Dim worker As New Thread(Sub() Serve(client))
                    worker.IsBackground = True
                    worker.Start()
                Loop
            Catch ex As SocketException
            Catch ex As ObjectDisposedException
            End Try
        End Sub
    End Class
End Namespace
