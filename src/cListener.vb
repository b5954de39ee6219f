Imports org.wildman.simplesock
Imports System.Net.Sockets

Public Class cListener

    WithEvents server As SSServer
    Dim myPort As Integer
    WithEvents tmr As Timer

    Dim myManager As cClientManager

    Public Event connectionRequest(ByVal client As TcpClient)

    ''' <summary>
    ''' The manager is stored before listening starts, so it is already set when connections begin
    ''' arriving.
    ''' </summary>
    Public Sub New(ByVal iPort As Integer, ByRef clManager As cClientManager)

        myManager = clManager
        setupListener(iPort)

    End Sub

    Public Sub setupListener(ByVal iPort As Integer)

        myPort = iPort

        server = New SSServer
        server.listen(iPort)

    End Sub

    Public Sub StopListening()
        server.stopListening()
        ' The timer is stopped only if one has been assigned.
        If tmr IsNot Nothing Then tmr.Stop()
    End Sub

    ''' <summary>
    ''' Each incoming connection is re-raised as connectionRequest with the raw TcpClient, leaving
    ''' creation of the per-client object to whoever handles the event.
    ''' </summary>
    Private Sub sock_ConnectionRequest(ByVal server As SSServer, ByVal client As System.Net.Sockets.TcpClient) Handles server.onIncomingConnection
        RaiseEvent connectionRequest(client)
    End Sub
End Class
