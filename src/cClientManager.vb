Imports org.wildman.simplesock

Public Class cClientManager

    Private _client() As cClient
    Private Const myModule As String = "ClientManager"

    WithEvents _listener As cListener
    WithEvents PingTimer As Timer

    ' This will start up the listening class.  We will listen
    ' on the given port.
    Public Sub New(ByVal listenPort As Integer)
        ' Start up listener
        setupListener(listenPort)
        ReDim _client(0)

        PingTimer = New Timer
        PingTimer.Interval = 10000
        PingTimer.Enabled = True

    End Sub

    ' Gives the listening class
    Public ReadOnly Property Listener() As cListener
        Get
            Return (_listener)
        End Get
    End Property

    ' Sets up the listening class
    Public Sub setupListener(ByVal port As Integer)
        _listener = Nothing
        _listener = New cListener(port, Me)
    End Sub

    ' When we get a connection request, we get the ID of where to drop the
    ' new client in, then add it
    Private Sub connectionRequest(ByVal client As System.Net.Sockets.TcpClient) Handles _listener.connectionRequest
        Dim fs As Integer
        fs = getFreeSpot()

        _client(fs) = New cClient(Me, fs, client)
    End Sub

    Public Sub StopServer()
        _listener.StopListening()
    End Sub

    ' Gets the next available ID, and if there are no free
    ' spots, makes a new slot
    Private Function getFreeSpot()
        Dim i As Integer

        For i = 0 To UBound(_client)
            If _client(i) Is Nothing Then
                Return i
            End If
        Next

        ReDim Preserve _client(UBound(_client) + 10)

        Return getFreeSpot()
    End Function

    Public Sub connectionClosed(ByVal ID As Integer)
        _client(ID) = Nothing
    End Sub

    Public Function getNumConnections() As Integer
        Dim n As Integer = 0

        ' If there are no connections yet, return 0
        If _client Is Nothing Then
            Return 0
        End If

        For Each c As cClient In _client
            If c Is Nothing = False Then
                If c.isConnected = True Then
                    n += 1
                End If
            End If
        Next

        Return n
    End Function

    Private Sub Pinger() Handles PingTimer.Tick
        sendMessageToAll(New cMessage(cMessage.MESSAGES.M_Ping))
        For Each c As cClient In _client
            If c Is Nothing = False Then
                If c.isConnected = True Then
                    c.MyPT += 1
                End If
            End If
        Next
    End Sub

#Region "Message Sending"
    Public Sub SEND_Message(ByVal uID As Integer, ByVal roomName As String, ByVal Msg As String)

        Dim mmsg As New cMessage(cMessage.MESSAGES.M_ChatMessage)

        mmsg.addInt(uID)
        mmsg.addString(Msg)

        sendMessageToAll(mmsg)

    End Sub

    ' This will send a message to all clients in the manager
    Public Sub sendMessageToAll(ByRef msg As cMessage)
        For Each c As cClient In _client
            If c Is Nothing = False Then
                If c.isConnected = True Then
                    c.SendData(msg)
                End If
            End If
        Next
    End Sub

    Public Function getClient(ByVal UID As Integer) As cClient

        For Each c As cClient In _client
            If c Is Nothing = False Then
                If c.isConnected = True Then
                    If c.myID = UID Then
                        Return c
                    End If
                End If
            End If
        Next

        Return Nothing

    End Function

#End Region

End Class
