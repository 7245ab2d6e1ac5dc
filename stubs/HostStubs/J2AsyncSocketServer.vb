' Stand-in for the host's socket server library (J2_Async_Socket_Listener), which can't be had.
' A real TCP listener: each chunk a client sends is handed to the callback, and what the callback
' places with args.SetBuffer is sent back to that client.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Namespace J2_Async_Socket_Listener.J2AsyncSocketServer

    Namespace J2EventArg
        Public Class ErrorEventArgs
            Inherits EventArgs

            Public ReadOnly Property Exception As Exception

            Public Sub New(ex As Exception)
                Exception = ex
            End Sub
        End Class
    End Namespace

    ''' <summary>What a connection last received, handed on as args.UserToken.</summary>
    Public Class Token
        Public Property DataReceived As Byte() = {}
    End Class

    Public Class AsynchronousSocketListener
        Public Event ClientAccepted(e As SocketAsyncEventArgs)
        Public Event ClientDisconnected(e As SocketAsyncEventArgs)
        Public Event HandledError(sender As Object, e As J2EventArg.ErrorEventArgs)

        Private ReadOnly _Callback As Action(Of SocketAsyncEventArgs)
        Private ReadOnly _Connections As Integer
        Private ReadOnly _BufferSize As Integer
        Private _Listener As Socket = Nothing
        Private ReadOnly _Clients As New List(Of Socket)

        Public Sub New(callback As Action(Of SocketAsyncEventArgs), connections As Integer, bufferSize As Integer)
            _Callback = callback
            _Connections = connections
            _BufferSize = bufferSize
        End Sub

        Public ReadOnly Property IsListening As Boolean
            Get
                Return _Listener IsNot Nothing
            End Get
        End Property

        Public Sub Start(port As Integer, address As IPAddress)
            _Listener = New Socket(address.AddressFamily, SocketType.Stream, ProtocolType.Tcp)
            _Listener.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
            _Listener.Bind(New IPEndPoint(address, port))
            _Listener.Listen(_Connections)
            Dim oListener = _Listener
            Call New Thread(Sub() AcceptClients(oListener)) With {.IsBackground = True}.Start()
        End Sub

        Public Sub [Stop]()
            Dim oListener = _Listener
            _Listener = Nothing
            oListener?.Close()
            SyncLock _Clients
                _Clients.ForEach(Sub(s) s.Close())
                _Clients.Clear()
            End SyncLock
        End Sub

        Private Sub AcceptClients(oListener As Socket)
            Try
                Do
                    Dim oClient = oListener.Accept()
                    SyncLock _Clients
                        _Clients.Add(oClient)
                    End SyncLock
                    Call New Thread(Sub() ServeClient(oClient)) With {.IsBackground = True}.Start()
                Loop
            Catch ex As Exception When _Listener IsNot oListener
                ' Stopped
            Catch ex As Exception
                RaiseEvent HandledError(Me, New J2EventArg.ErrorEventArgs(ex))
            End Try
        End Sub

        Private Sub ServeClient(oClient As Socket)
            Dim buffer(_BufferSize - 1) As Byte
            Dim args As New SocketAsyncEventArgs With {.AcceptSocket = oClient, .UserToken = New Token}
            RaiseEvent ClientAccepted(args)
            Try
                Do
                    Dim nRead = oClient.Receive(buffer)
                    If nRead = 0 Then Exit Do
                    CType(args.UserToken, Token).DataReceived = buffer.Take(nRead).ToArray
                    ' The args here never go through a socket operation, so BytesTransferred stays
                    ' 0 and LastOperation stays None, unlike args that Socket.ReceiveAsync has
                    ' filled; the length of the chunk is in Count and in the token's DataReceived.
                    args.SetBuffer(buffer, 0, nRead)
                    _Callback(args)
                    If args.Buffer IsNot buffer Then oClient.Send(args.Buffer, args.Offset, args.Count, SocketFlags.None)
                Loop
            Catch ex As SocketException
            Catch ex As ObjectDisposedException
            Catch ex As Exception
                RaiseEvent HandledError(Me, New J2EventArg.ErrorEventArgs(ex))
            Finally
                SyncLock _Clients
                    _Clients.Remove(oClient)
                End SyncLock
                oClient.Close()
                RaiseEvent ClientDisconnected(args)
            End Try
        End Sub
    End Class

End Namespace
