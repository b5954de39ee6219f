' Replacement for the org.wildman.simplesock socket library, which can't be had here: only the
' members that the game calls, over System.Net.Sockets. Every event is raised on the thread that
' called SSClient.InitDispatcher, through its SynchronizationContext.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Namespace org.wildman.simplesock

    Public Enum SS_ERROR
        ConnectFailed
        ConnectionLost
        SendFailed
    End Enum

    Public Class SSClient
        Private Shared Dispatcher As SynchronizationContext

        Private Client As TcpClient
        Private Stream As NetworkStream
        Private Closing As Boolean

        Public Event onDataReceived(ByVal source As SSClient, ByVal data() As Byte)
        Public Event onError(ByVal source As SSClient, ByVal err As SS_ERROR, ByVal msg As String)

        ''' <summary>Called once on the game's UI thread before any socket exists.</summary>
        Public Shared Sub InitDispatcher()
            Dispatcher = SynchronizationContext.Current
        End Sub

        Friend Shared Sub Raise(ByVal handler As Action)
            If Dispatcher Is Nothing Then handler() Else Dispatcher.Post(Sub(state) handler(), Nothing)
        End Sub

        Public Sub connect(ByVal host As String, ByVal port As Integer, ByVal flag As Boolean)
            Try
                accept(New TcpClient(host, port))
            Catch ex As SocketException
                Raise(Sub() RaiseEvent onError(Me, SS_ERROR.ConnectFailed, ex.Message))
            End Try
        End Sub

        ''' <summary>Takes over a connection and reads it in the background.</summary>
        Public Sub accept(ByVal tcp As TcpClient)
            Client = tcp
            Stream = tcp.GetStream()
            Dim reader As New Thread(AddressOf ReadLoop)
            reader.IsBackground = True
            reader.Start()
        End Sub

        Private Sub ReadLoop()
            Dim buffer(8191) As Byte
            Dim n As Integer
            Try
                n = Stream.Read(buffer, 0, buffer.Length)
                While n > 0
                    Dim chunk(n - 1) As Byte
                    Array.Copy(buffer, chunk, n)
                    Raise(Sub() RaiseEvent onDataReceived(Me, chunk))
                    n = Stream.Read(buffer, 0, buffer.Length)
                End While
            Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is ObjectDisposedException
            End Try
            If Not Closing Then Raise(Sub() RaiseEvent onError(Me, SS_ERROR.ConnectionLost, "The connection was closed."))
        End Sub

        Public Sub send(ByVal data() As Byte)
            Try
                If Closing OrElse Stream Is Nothing Then Throw New IO.IOException("The connection is closed.")
                Stream.Write(data, 0, data.Length)
            Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is ObjectDisposedException
                Raise(Sub() RaiseEvent onError(Me, SS_ERROR.SendFailed, ex.Message))
            End Try
        End Sub

        Public Sub disconnect()
            Closing = True
            If Client IsNot Nothing Then Client.Close()
        End Sub
    End Class

    Public Class SSServer
        Private Listener As TcpListener

        Public Event onIncomingConnection(ByVal server As SSServer, ByVal client As TcpClient)

        Public Sub listen(ByVal port As Integer)
            Listener = New TcpListener(IPAddress.Any, port)
            Listener.Start()
            Dim acceptor As New Thread(AddressOf AcceptLoop)
            acceptor.IsBackground = True
            acceptor.Start()
        End Sub

        Private Sub AcceptLoop()
            Try
                While True
                    Dim tcp As TcpClient = Listener.AcceptTcpClient()
                    SSClient.Raise(Sub() RaiseEvent onIncomingConnection(Me, tcp))
                End While
            Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
            End Try
        End Sub

        Public Sub stopListening()
            Listener.Stop()
        End Sub
    End Class

End Namespace
