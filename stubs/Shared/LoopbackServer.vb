' Shared by the stand-ins in stubs/ that are servers: a TCP server on 127.0.0.1 that serves each
' connection on a thread of its own and keeps what it received.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public MustInherit Class LoopbackServer(Of TReceived)
    Private ReadOnly _listener As TcpListener
    Private ReadOnly _received As New List(Of TReceived)

    Protected Sub New(ByVal port As Integer)
        _listener = New TcpListener(IPAddress.Loopback, port)
        _listener.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
    End Sub

    Public Overridable Sub Start()
        _listener.Start()
        Dim acceptor As New Thread(AddressOf AcceptLoop) With {.IsBackground = True}
        acceptor.Start()
    End Sub

    Public Sub [Stop]()
        _listener.Stop()
    End Sub

    Protected MustOverride Sub Serve(ByVal client As TcpClient)

    ''' <summary>
    ''' A copy of what was received so far, in order.
    ''' </summary>
    Protected ReadOnly Property Received As List(Of TReceived)
        Get
            SyncLock _received
                Return New List(Of TReceived)(_received)
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Keeps the item; gives how many are kept now.
    ''' </summary>
    Protected Function Keep(ByVal item As TReceived) As Integer
        SyncLock _received
            _received.Add(item)
            Return _received.Count
        End SyncLock
    End Function

    Private Sub AcceptLoop()
        Try
            While True
                Dim client As TcpClient = _listener.AcceptTcpClient()
                Dim worker As New Thread(Sub() Serve(client)) With {.IsBackground = True}
                worker.Start()
            End While
        Catch ex As SocketException
            ' The listener was stopped.
        Catch ex As ObjectDisposedException
        End Try
    End Sub
End Class
