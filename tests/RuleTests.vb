Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection

''' <summary>The rules that the jobs rest on, grouped by part.</summary>
Public Class RuleTests

#Region "Wire format and relay"

    ''' <summary>
    ''' Every split point from 0 to the full length is tried, including an empty first or second
    ''' chunk. Each must yield exactly one message whose fields read back in the order written: int,
    ''' string, boolean, int, boolean. A chunk holding a whole ping followed by this message must
    ''' then yield both, in order.
    ''' </summary>
    <Fact>
    Public Sub AMessageReadsBackHoweverTheStreamIsCut()
        Dim m As New cMessage(cMessage.MESSAGES.M_MoveEvent)
        m.addInt(-5)
        m.addString("Rennel")
        m.addBoolean(True)
        m.addInt(12345678)
        m.addBoolean(False)
        Dim wire = m.buildMessage()

        For cut As Integer = 0 To wire.Length
            Dim got As New List(Of cMessage)
            Dim h As New cMessageHandler
            AddHandler h.messageReceived, Sub(ByRef msg As cMessage) got.Add(msg)
            h.addReceivedData(wire.Substring(0, cut))
            h.addReceivedData(wire.Substring(cut))
            Assert.Equal(1, got.Count)
            Assert.Equal(cMessage.MESSAGES.M_MoveEvent, got(0).ID)
            Assert.Equal(-5, got(0).getInt())
            Assert.Equal("Rennel", got(0).getString())
            Assert.True(got(0).getBoolean())
            Assert.Equal(12345678, got(0).getInt())
            Assert.False(got(0).getBoolean())
        Next

        Dim both As New List(Of cMessage)
        Dim joined As New cMessageHandler
        AddHandler joined.messageReceived, Sub(ByRef msg As cMessage) both.Add(msg)
        joined.addReceivedData(New cMessage(cMessage.MESSAGES.M_Ping).buildMessage() & wire)
        Assert.Equal({cMessage.MESSAGES.M_Ping, cMessage.MESSAGES.M_MoveEvent}, both.ConvertAll(Function(x) x.ID).ToArray())
    End Sub

    ''' <summary>
    ''' With a raw peer as the second client, the own client sends a move, a melee and a blast,
    ''' while the peer sends damage of 40 to shaman 1. That damage must bring shaman 1 from 1000 to
    ''' 960. All four messages must reach the peer, including the peer's own.
    ''' </summary>
    <Fact>
    Public Sub TheServerRelaysMovesMeleeSpellsAndDamageToEveryClient()
        World.Start()
        Dim peer As New TcpClient("127.0.0.1", Port)
        Assert.True(PumpUntil(Function() ServerClientMgr.getNumConnections() = 2))
        MyClient.Move_Shaman(True, cSprManager.E_Direction.Up)
        MyClient.Meelee_Event(cSprManager.E_SpriteType.MeeleeHit, cSprManager.E_Direction.Up)
        MyClient.Create_Spell(cSprManager.E_SpriteType.Spell_Blast, 0)
        Dim hurt As New cMessage(cMessage.MESSAGES.M_InflictDmg)
        hurt.addInt(1)
        hurt.addInt(40)
        Dim dmg = Wire(hurt)
        peer.GetStream().Write(dmg, 0, dmg.Length)
        Assert.True(PumpUntil(Function() Shamans(1).Health = 960))

        Dim ids As New List(Of cMessage.MESSAGES)
        Dim reader As New cMessageHandler
        AddHandler reader.messageReceived, Sub(ByRef msg As cMessage) ids.Add(msg.ID)
        Dim buf(4095) As Byte
        ' Reads may split or merge messages, so the bytes go through a cMessageHandler until four
        ' whole messages are out. The ids are sorted because the own client's and the peer's
        ' messages can interleave, so the expected array is in ascending enum order.
        While ids.Count < 4
            Assert.True(PumpUntil(Function() peer.Available > 0))
            reader.addReceivedData(Text.Encoding.ASCII.GetString(buf, 0, peer.GetStream().Read(buf, 0, buf.Length)))
        End While
        Assert.Equal({cMessage.MESSAGES.M_MoveEvent, cMessage.MESSAGES.M_MeeleeEvent, cMessage.MESSAGES.M_SpellCreated, cMessage.MESSAGES.M_InflictDmg}, ids.OrderBy(Function(x) x).ToArray())
        peer.Close()
    End Sub

    ''' <summary>
    ''' The test plays server on a free loopback port: it writes a ping to the cClientClient and
    ''' expects the exact bytes of an M_PingReply back.
    ''' </summary>
    <Fact>
    Public Sub TheClientAnswersAPing()
        World.Start()
        Dim server As New TcpListener(IPAddress.Loopback, FreePort())
        server.Start()
        Dim client As New cClientClient
        client.Connect("127.0.0.1", CType(server.LocalEndpoint, IPEndPoint).Port)
        Dim line = server.AcceptTcpClient().GetStream()
        Dim ping = Wire(New cMessage(cMessage.MESSAGES.M_Ping))
        line.Write(ping, 0, ping.Length)
        Dim reply = Wire(New cMessage(cMessage.MESSAGES.M_PingReply))
        Assert.True(PumpUntil(Function() line.DataAvailable))
        Dim got(reply.Length - 1) As Byte
        line.Read(got, 0, got.Length)
        Assert.Equal(reply, got)
        server.Stop()
    End Sub

#End Region

#Region "Walking and actions"

    ''' <summary>
    ''' After two frames, a left step from x 262 must move. At x 24 the step is refused, while the
    ''' facing still turns left.
    ''' </summary>
    <Fact>
    Public Sub AStepNeedsGreenMaskAhead()
        World.Start()
        Frames(2)
        InpMgr.SetAction(0, cSprManager.E_CurrentShamanAction.A_Walk, cSprManager.E_Direction.Left)
        Assert.True(Shamans(0).Xpos < 262)

        Shamans(0).Xpos = 24
        InpMgr.SetAction(0, cSprManager.E_CurrentShamanAction.A_Walk, cSprManager.E_Direction.Left)
        Assert.Equal(24.0F, Shamans(0).Xpos)
        Assert.Equal(cSprManager.E_Direction.Left, Shamans(0).CurrentDirection)
    End Sub

    ''' <summary>
    ''' While a kick runs, walk and stand requests are dropped, so x stays 262. Once the kick ends,
    ''' the same walk request moves.
    ''' </summary>
    <Fact>
    Public Sub NoOtherActionUntilAKickEnds()
        World.Start()
        InpMgr.SetAction(0, cSprManager.E_CurrentShamanAction.A_MeeleeKick, cSprManager.E_Direction.Down)
        InpMgr.SetAction(0, cSprManager.E_CurrentShamanAction.A_Walk, cSprManager.E_Direction.Left)
        InpMgr.SetAction(0, cSprManager.E_CurrentShamanAction.A_Stand, cSprManager.E_Direction.Left)
        Assert.Equal(cSprManager.E_CurrentShamanAction.A_MeeleeKick, Shamans(0).ShaAction)
        Assert.Equal(262.0F, Shamans(0).Xpos)
        Assert.True(RunUntil(Function() Shamans(0).ShaAction = cSprManager.E_CurrentShamanAction.A_Stand))
        InpMgr.SetAction(0, cSprManager.E_CurrentShamanAction.A_Walk, cSprManager.E_Direction.Left)
        Assert.True(Shamans(0).Xpos < 262)
    End Sub

    ''' <summary>
    ''' Cooldown reads 29 after the pressing frame and 28 a frame later, so a held key acts only
    ''' once. The release frame (27) and a fresh press during cooldown (26) only tick it down. 26
    ''' more frames reach 0, and the next press starts a new action at 29.
    ''' </summary>
    <Fact>
    Public Sub OneActionPerKeyPressAndACooldownBetween()
        World.Start()
        Hold(Keys.Z)
        Frames(1)
        Assert.Equal(29, Shamans(0).Cooldown)
        Frames(1)
        Assert.Equal(28, Shamans(0).Cooldown)
        Release(Keys.Z)
        Frames(1)
        Hold(Keys.Z)
        Frames(1)
        Assert.Equal(26, Shamans(0).Cooldown)
        Release(Keys.Z)
        Frames(26)
        Hold(Keys.Z)
        Frames(1)
        Assert.Equal(29, Shamans(0).Cooldown)
        Release(Keys.Z)
    End Sub

    ''' <summary>
    ''' With both keys of a pair held, Down wins over Up and Left over Right.
    ''' </summary>
    <Fact>
    Public Sub DownBeatsUpAndLeftBeatsRight()
        World.Start()
        Hold(Keys.Up)
        Hold(Keys.Down)
        Assert.True(RunUntil(Function() Shamans(0).Moving))
        Assert.Equal(cSprManager.E_Direction.Down, Shamans(0).CurrentDirection)
        Release(Keys.Up)
        Release(Keys.Down)
        Hold(Keys.Right)
        Hold(Keys.Left)
        Assert.True(RunUntil(Function() Shamans(0).CurrentDirection = cSprManager.E_Direction.Left))
        Release(Keys.Right)
        Release(Keys.Left)
    End Sub

#End Region

#Region "Melee and damage"

    ''' <summary>
    ''' Rennel at x 250 is 12 pixels left of shaman 0's x 262. Facing left or right reaches him,
    ''' while facing up does not.
    ''' </summary>
    <Fact>
    Public Sub MeleeReachesOnlyAnOpponentInFrontFacingLeftOrRight()
        World.Start()
        Place(1, "Rennel", 250, 262)
        Shamans(0).CurrentDirection = cSprManager.E_Direction.Left
        Assert.Equal(1, SpriteMgr.CheckMeeleeHit(Shamans(0)))
        Shamans(0).CurrentDirection = cSprManager.E_Direction.Up
        Assert.Equal(-1, SpriteMgr.CheckMeeleeHit(Shamans(0)))
        Shamans(0).CurrentDirection = cSprManager.E_Direction.Right
        Assert.Equal(1, SpriteMgr.CheckMeeleeHit(Shamans(0)))
        ' Facing right, the strike lands at the feet, 45 below the attacker's top.
        Shamans(1).Zpos = 282
        Assert.Equal(1, SpriteMgr.CheckMeeleeHit(Shamans(0)))
        ' At 138 pixels away the target is out of reach. At 8 pixels, a target of the Blue tribe
        ' is not reported.
        Shamans(1).Xpos = 400
        Assert.Equal(-1, SpriteMgr.CheckMeeleeHit(Shamans(0)))
        Shamans(1).Xpos = 270
        Shamans(1).ShaTribe = cSprManager.E_Tribe.Blue
        Assert.Equal(-1, SpriteMgr.CheckMeeleeHit(Shamans(0)))
    End Sub

    ''' <summary>
    ''' An index with no shaman must be ignored without touching the others, so only shaman 1 loses
    ''' 40.
    ''' </summary>
    <Fact>
    Public Sub DamageLowersOnlyTheNamedShaman()
        World.Start()
        MyClient.EVT_Inflict_Damage(1, 40)
        MyClient.EVT_Inflict_Damage(7, 40)
        Assert.Equal(960.0F, Shamans(1).Health)
        Assert.Equal(1000.0F, Shamans(0).Health)
    End Sub

#End Region

#Region "Spells"

    ''' <summary>
    ''' Reads cSpellMgr's private Spell array by reflection; a free slot holds Nothing.
    ''' </summary>
    Private Function SpellSlots() As cSpell()
        Return CType(GetType(cSpellMgr).GetField("Spell", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(SpellMgr), cSpell())
    End Function

    ''' <summary>
    ''' Rennel is 68 pixels ahead. The blast must free slot 0 when it hits and deal no more damage
    ''' over ten further frames.
    ''' </summary>
    <Fact>
    Public Sub ABlastHitsOnceAndFreesItsSlot()
        World.Start()
        Shamans(0).CurrentDirection = cSprManager.E_Direction.Right
        Place(1, "Rennel", 330, 262)
        SpellMgr.CreateSpell(cSprManager.E_SpriteType.Spell_Blast, 0)
        Assert.True(RunUntil(Function() Shamans(1).Health < 1000))
        Assert.Null(SpellSlots()(0))
        Dim health = Shamans(1).Health
        Frames(10)
        Assert.Equal(health, Shamans(1).Health)
    End Sub

    ''' <summary>
    ''' Tovrak at (30, 10) facing left casts a blast that starts at (30, 24), facing left, and mana
    ''' falls from 1000 to 930. Leaving the screen frees slot 0.
    ''' </summary>
    <Fact>
    Public Sub ABlastLeavingTheScreenFreesItsSlotForTheNext()
        World.Start()
        Place(0, "Tovrak", 30, 10)
        Shamans(0).CurrentDirection = cSprManager.E_Direction.Left
        SpellMgr.CreateSpell(cSprManager.E_SpriteType.Spell_Blast, 0)
        Dim blast = SpellSlots()(0)
        Assert.Equal(930.0F, Shamans(0).Mana)
        Assert.Equal({30, 24}, {blast.XPos, blast.ZPos})
        Assert.Equal(cSprManager.E_Direction.Left, blast.Direction)
        Assert.True(RunUntil(Function() SpellSlots()(0) Is Nothing))
        ' It passes the corner where shaman 2, not in the game, stands unseen.
        Assert.False(PumpUntil(Function() Shamans(2).Health <> 0, 0.3))
        ' The array holds a single slot, so this second blast can only be placed because the first
        ' one freed it.
        SpellMgr.CreateSpell(cSprManager.E_SpriteType.Spell_Blast, 0)
        Assert.Single(SpellSlots())
        Assert.NotNull(SpellSlots()(0))
    End Sub

    ''' <summary>
    ''' Mana of 20 equals Blast's cost of 20, and the cast key must do nothing, so the caster needs
    ''' strictly more than the cost.
    ''' </summary>
    <Fact>
    Public Sub TheCastKeyNeedsMoreManaThanTheSpellCosts()
        World.Start()
        Shamans(0).Mana = 20
        Hold(Keys.C)
        Frames(1)
        Release(Keys.C)
        Assert.False(PumpUntil(Function() Shamans(0).ShaAction = cSprManager.E_CurrentShamanAction.A_SpellCast, 0.5))
        Assert.Null(SpellSlots()(0))
    End Sub

#End Region

#Region "Helpers"

    ''' <summary>
    ''' Higher Zpos is drawn later: at 300 and 200, shaman 0 gets order 1, and with equal Zpos the
    ''' orders follow the index. GetShaman gives -1 for a tribe with no shaman.
    ''' </summary>
    <Fact>
    Public Sub RenderOrderGoesByDepthAndTribesFindTheirShaman()
        World.Start()
        Shamans(0).Zpos = 300
        Shamans(1).Zpos = 200
        Level.GetRenderOrder()
        Assert.Equal({1, 0}, {Shamans(0).RenderOrder, Shamans(1).RenderOrder})
        Shamans(1).Zpos = 300
        Level.GetRenderOrder()
        Assert.Equal({0, 1}, {Shamans(0).RenderOrder, Shamans(1).RenderOrder})
        Assert.Equal(1, Level.GetShaman(cSprManager.E_Tribe.Red))
        Assert.Equal(-1, Level.GetShaman(cSprManager.E_Tribe.Yellow))
    End Sub

    ''' <summary>
    ''' 200 draws from RNDI(3, 4) must produce both 3 and 4 and nothing else, so the upper bound is
    ''' inclusive.
    ''' </summary>
    <Fact>
    Public Sub RNDIIncludesBothEnds()
        Dim seen As New HashSet(Of Integer)
        For i As Integer = 1 To 200
            seen.Add(RNDI(3, 4))
        Next
        Assert.Equal({3, 4}, seen.OrderBy(Function(x) x))
    End Sub

#End Region

End Class
