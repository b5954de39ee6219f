Imports org.wildman.simplesock

''' <summary>
''' The player's side of the connection: methods without a prefix send local actions to the server,
''' and the EVT_ methods apply incoming actions to the shared Shamans array.
''' </summary>
Public Class cClientClient

    Dim WithEvents Sock As SSClient
    WithEvents msgHandler As cMessageHandler

    Public Sub New()
        Sock = New SSClient
        msgHandler = New cMessageHandler
    End Sub

    Public Sub Connect(ByVal ip As String, ByVal port As Integer)
        Sock.connect(ip, port, False)
    End Sub

    Public Sub SendData(ByRef m As cMessage)
        Dim MsgString As String
        MsgString = m.buildMessage

        Dim data As Byte()
        data = System.Text.Encoding.ASCII.GetBytes(MsgString)
        Sock.send(data)
    End Sub

    ''' <summary>
    ''' Received bytes are decoded as ASCII and buffered in the handler, which raises
    ''' messageReceived once a whole frame is present.
    ''' </summary>
    Private Sub sock_DataArrival(ByVal source As SSClient, ByVal data() As Byte) Handles Sock.onDataReceived
        Dim recdata As String

        recdata = New String(System.Text.Encoding.ASCII.GetChars(data))
        msgHandler.addReceivedData(recdata)
    End Sub

    ''' <summary>
    ''' On error the socket is only disconnected; nothing here reconnects.
    ''' </summary>
    Public Sub sock_Error(ByVal source As SSClient, ByVal err As SS_ERROR, ByVal msg As String) Handles Sock.onError
        Sock.disconnect()
    End Sub

    ''' <summary>
    ''' The payload readers return values in the order they were added, and VB evaluates arguments
    ''' left to right, so the getInt and getBoolean calls in each argument list must follow the
    ''' sender's order.
    ''' </summary>
    Private Sub Msgs(ByRef msg As cMessage) Handles msgHandler.messageReceived
        ' Process all incomming messages
        My.Forms.frmDebugger.AddLog(msg.ID.ToString)
        Select Case msg.ID
            Case cMessage.MESSAGES.M_MoveEvent
                ' Reads tribe, moving flag and direction, the order Move_Shaman writes them.
                EVT_Move_Shaman(msg.getInt, msg.getBoolean, msg.getInt)
            Case cMessage.MESSAGES.M_Ping
                ' A ping is answered at once with an empty reply.
                SendData(New cMessage(cMessage.MESSAGES.M_PingReply))
            Case cMessage.MESSAGES.M_MeeleeEvent
                ' Reads tribe, event type and direction, as written by Meelee_Event.
                EVT_Meelee_Event(msg.getInt, msg.getInt, msg.getInt)
            Case cMessage.MESSAGES.M_SpellCreated
                EVT_Create_Spell(msg.getInt, msg.getInt)
            Case cMessage.MESSAGES.M_InflictDmg
                ' Reads the target index and damage amount, as written by Inflict_Damage.
                EVT_Inflict_Damage(msg.getInt, msg.getInt)

        End Select
    End Sub

    ''' <summary>
    '''   This checks which shaman was moved and then either stops or begins
    '''   the move in that direction
    ''' </summary>
    ''' <param name="shaID">
    ''' The tribe of the shaman to move
    ''' </param>
    ''' <param name="IsMoving">
    '''   Whether to begin moving, or stand
    ''' </param>
    ''' <param name="Dir">
    '''   The direction to move in
    ''' </param>
    Public Sub EVT_Move_Shaman(ByVal shaID As Integer, ByVal IsMoving As Boolean, ByVal Dir As cSprManager.E_Direction)
        Dim shaIndex As Integer
        ' The tribe is mapped to an array index, and -1 means no matching shaman, so the message
        ' is ignored.
        shaIndex = Level.GetShaman(shaID)
        If shaIndex <> -1 Then
            ' The direction changes only when starting a move; stopping keeps the last direction
            ' so the stand pose faces it.
            If IsMoving = True Then
                ' Begin moving
                Shamans(shaIndex).CurrentDirection = Dir
                Shamans(shaIndex).Moving = IsMoving
            Else
                ' Stop moving
                Shamans(shaIndex).Moving = IsMoving
                InpMgr.SetAction(shaIndex, cSprManager.E_CurrentShamanAction.A_Stand, Shamans(shaIndex).CurrentDirection)
            End If
        End If
    End Sub

    ''' <summary>
    '''   This sends a message to the server to let everyone know that we have moved, or
    '''   just changed direction
    ''' </summary>
    ''' <param name="ismoving">
    '''   Are we moving, or just changing direction
    ''' </param>
    ''' <param name="direction">
    '''   The direction we are moving in
    ''' </param>
    Public Sub Move_Shaman(ByVal ismoving As Boolean, ByVal direction As cSprManager.E_Direction)
        ' Sends only on a change: starting, stopping or turning. For example, if already moving
        ' with the same direction and called with True, nothing is sent; with a new direction, a
        ' message is sent. Local state is not updated here.
        If (ismoving = True And Shamans(MyShaman).Moving = False) Or (ismoving = False And Shamans(MyShaman).Moving = True) Or direction <> Shamans(MyShaman).CurrentDirection Then
            Dim mmsg As New cMessage(cMessage.MESSAGES.M_MoveEvent)

            ' The write order must match the reads in Msgs for M_MoveEvent.
            mmsg.addInt(Shamans(MyShaman).ShaTribe)
            mmsg.addBoolean(ismoving)
            mmsg.addInt(direction)

            SendData(mmsg)
        End If
    End Sub

    Public Sub EVT_Meelee_Event(ByVal shaID As Integer, ByVal mtype As cSprManager.E_SpriteType, ByVal mdir As Integer)
        Dim shaIndex As Integer
        shaIndex = Level.GetShaman(shaID)

        If shaIndex <> -1 Then
            ' Only the hit, kick and cast types map to an action; other sprite types are ignored.
            Select Case mtype
                Case cSprManager.E_SpriteType.MeeleeHit
                    InpMgr.SetAction(shaIndex, cSprManager.E_CurrentShamanAction.A_MeeleeHit, mdir)
                Case cSprManager.E_SpriteType.MeeleeKick
                    InpMgr.SetAction(shaIndex, cSprManager.E_CurrentShamanAction.A_MeeleeKick, mdir)
                Case cSprManager.E_SpriteType.SpellCast
                    InpMgr.SetAction(shaIndex, cSprManager.E_CurrentShamanAction.A_SpellCast, mdir)
            End Select
        End If
    End Sub

    Public Sub Meelee_Event(ByVal mEventType As cSprManager.E_SpriteType, ByVal direction As cSprManager.E_Direction)
        Dim mmsg As New cMessage(cMessage.MESSAGES.M_MeeleeEvent)

        mmsg.addInt(Shamans(MyShaman).ShaTribe)
        mmsg.addInt(mEventType)
        mmsg.addInt(direction)

        SendData(mmsg)
    End Sub

    Public Sub EVT_Create_Spell(ByVal sType As Integer, ByVal srcSha As Integer)
        ' The spell is created locally from the relayed type and source shaman.
        SpellMgr.CreateSpell(sType, srcSha)
    End Sub

    Public Sub Create_Spell(ByVal sType As cSprManager.E_SpriteType, ByVal SrcSha As Integer)
        Dim mmsg As New cMessage(cMessage.MESSAGES.M_SpellCreated)

        mmsg.addInt(sType)
        mmsg.addInt(SrcSha)

        SendData(mmsg)
    End Sub

    Public Sub EVT_Inflict_Damage(ByVal uid As Integer, ByVal dmg As Integer)
        ' Here uid is used directly as an index into Shamans, not mapped through GetShaman, so
        ' values outside the array bounds are dropped.
        If uid >= 0 AndAlso uid <= UBound(Shamans) Then
            ' A negative amount would raise health.
            Shamans(uid).Health -= dmg
        End If
    End Sub

    ''' <summary>
    ''' Damage goes out as a message, so every receiver, this one included if the server relays it
    ''' back, applies it through EVT_Inflict_Damage.
    ''' </summary>
    Public Sub Inflict_Damage(ByVal uid As Integer, ByVal dmgamount As Integer)
        Dim MMsg As New cMessage(cMessage.MESSAGES.M_InflictDmg)
        MMsg.addInt(uid)
        MMsg.addInt(dmgamount)

        SendData(MMsg)
    End Sub

End Class
