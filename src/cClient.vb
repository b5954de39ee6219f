Imports org.wildman.simplesock

Public Class cClient

    Public myID As Integer
    Dim myManager As cClientManager

    Dim myIP As String

    WithEvents msgHandler As cMessageHandler
    WithEvents sock As SSClient

    Public isConnected As Boolean

    Public MyPT As Integer

    ''' <summary>
    ''' Wraps a TcpClient already accepted by the listener and records the remote address as text;
    ''' the ID is what this object later reports to the manager when it closes.
    ''' </summary>
    Public Sub New(ByRef mgr As cClientManager, ByVal ID As Integer, ByVal client As System.Net.Sockets.TcpClient)
        myID = ID
        sock = New SSClient
        sock.accept(client)

        ' RemoteEndPoint is typed as EndPoint and converted implicitly to IPEndPoint here.
        Dim ca As System.Net.IPEndPoint = client.Client.RemoteEndPoint
        myIP = ca.Address.ToString

        myManager = mgr

        msgHandler = New cMessageHandler
        isConnected = True
    End Sub

    ''' <summary>
    ''' The message is serialized to a string and then encoded as ASCII, one byte per character.
    ''' </summary>
    Public Sub SendData(ByRef m As cMessage)
        Dim MsgString As String
        MsgString = m.buildMessage

        Dim data As Byte()
        data = System.Text.Encoding.ASCII.GetBytes(MsgString)
        sock.send(data)
    End Sub

    ''' <summary>
    ''' Data can arrive split or merged, so the raw text is passed to the handler, which rebuilds
    ''' whole messages from its own buffer.
    ''' </summary>
    Private Sub sock_DataArrival(ByVal source As SSClient, ByVal data() As Byte) Handles sock.onDataReceived
        Dim recdata As String

        recdata = New String(System.Text.Encoding.ASCII.GetChars(data))
        msgHandler.addReceivedData(recdata)
    End Sub

    ''' <summary>
    ''' Any socket error ends this connection and reports its ID to the manager.
    ''' </summary>
    Public Sub sock_Error(ByVal source As SSClient, ByVal err As SS_ERROR, ByVal msg As String) Handles sock.onError
        sock.disconnect()
        myManager.connectionClosed(myID)
    End Sub

    ''' <summary>
    ''' Movement, melee, spell and damage messages are relayed unchanged to all clients through the
    ''' manager; ping replies are accepted and ignored, and other IDs fall through without action.
    ''' </summary>
    Private Sub Msgs(ByRef msg As cMessage) Handles msgHandler.messageReceived

        Select Case msg.ID
            Case cMessage.MESSAGES.M_MoveEvent
                myManager.sendMessageToAll(msg)
            Case cMessage.MESSAGES.M_MeeleeEvent
                myManager.sendMessageToAll(msg)
            Case cMessage.MESSAGES.M_SpellCreated
                myManager.sendMessageToAll(msg)
            Case cMessage.MESSAGES.M_InflictDmg
                myManager.sendMessageToAll(msg)
            Case cMessage.MESSAGES.M_PingReply
        End Select

    End Sub

    ''' <summary>
    ''' Sends an M_InitData message with no payload.
    ''' </summary>
    Public Sub MSG_InitData()
        Dim mmsg As New cMessage(cMessage.MESSAGES.M_InitData)
        SendData(mmsg)
    End Sub

End Class
