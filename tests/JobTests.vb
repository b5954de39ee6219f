Imports System.Net.Sockets

''' <summary>One test for each job in shared/JOBS.md, numbered as there.</summary>
Public Class JobTests

    ''' <summary>
    ''' Runs the built game as a separate mono process from the test folder and waits for its
    ''' listener on port 7600. Bytes sent there must come straight back, and the process must still
    ''' be alive two seconds later. Finally kills the process, so a failed assertion leaves no game
    ''' running.
    ''' </summary>
    <Fact>
    Public Sub Job01_TheGameStartsAndServesPort7600()
        Dim dir = AppDomain.CurrentDomain.BaseDirectory
        Dim game = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("mono", """" & IO.Path.Combine(dir, "ShamanShowdown2.exe") & """") With {.UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = dir})
        Try
            Dim peer As TcpClient = Nothing
            Dim clock = Diagnostics.Stopwatch.StartNew()
            ' Polls every 200 ms and gives up after 60 seconds or as soon as the process exits, so
            ' a game that crashes on start fails the NotNull below instead of waiting out the
            ' minute.
            While peer Is Nothing AndAlso clock.Elapsed.TotalSeconds < 60 AndAlso Not game.HasExited
                Try
                    peer = New TcpClient("127.0.0.1", 7600)
                Catch ex As SocketException
                    Threading.Thread.Sleep(200)
                End Try
            End While
            Assert.NotNull(peer)
            Dim sent = RennelWalksLeft()
            peer.GetStream().Write(sent, 0, sent.Length)
            Dim back(sent.Length - 1) As Byte
            ' With the timeout set, a peer that never echoes makes Read throw after 10 seconds
            ' rather than block the test.
            peer.GetStream().ReadTimeout = 10000
            Dim n = 0
            ' One Read may return only part of the echo, so reads continue from offset n until all
            ' sent.Length bytes are in.
            While n < back.Length
                n += peer.GetStream().Read(back, n, back.Length - n)
            End While
            Assert.Equal(sent, back)
            Threading.Thread.Sleep(2000)
            Assert.False(game.HasExited)
            peer.Close()
        Finally
            If Not game.HasExited Then game.Kill()
        End Try
    End Sub

    ''' <summary>
    ''' Runs the game in-process. Both mana values start at 500 so that 60 frames must visibly raise
    ''' them, and cloud 0's x must shrink, so the sky scrolls left.
    ''' </summary>
    <Fact>
    Public Sub Job01_EachFrameDrawsTheLevelAndRunsTheShamans()
        World.Start()
        Assert.Equal(New Size(1024, 768), Window.Render.Size)
        Shamans(0).Mana = 500
        Shamans(1).Mana = 500
        Dim cloud = MapMgr.Clouds(0).xPos
        Frames(60)
        Assert.True(MapMgr.Clouds(0).xPos < cloud)
        Assert.True(Shamans(0).Mana > 500 AndAlso Shamans(1).Mana > 500)

        ' A low health bar still starts at its left edge, x 59.
        Shamans(0).Health = 200
        Frames(1)
        ' The stub engine draws every frame into its Friend, static Device.BackBuffer, so
        ' reflection reads that module field to sample the last frame's pixels.
        Dim frame = CType(GetType(MTV3D65.TVEngine).Assembly.GetType("MTV3D65.Device").GetField("BackBuffer", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing), Bitmap)
        ' At health 200 of the full 1000, the green bar must still cover x 70 on row 27, while x
        ' 40, left of the bar's start, must not be lime.
        Assert.Equal(Color.Lime.ToArgb(), frame.GetPixel(70, 27).ToArgb())
        Assert.NotEqual(Color.Lime.ToArgb(), frame.GetPixel(40, 27).ToArgb())
    End Sub

    ''' <summary>
    ''' Right after start, the game's own client must be the only connection. A move request must
    ''' not set Moving at once, only later while waiting, after the message has gone through the
    ''' server.
    ''' </summary>
    <Fact>
    Public Sub Job02_TheGameJoinsItsOwnServer()
        World.Start()
        Assert.Equal(1, ServerClientMgr.getNumConnections())
        MyClient.Move_Shaman(True, cSprManager.E_Direction.Right)
        Assert.False(Shamans(0).Moving)
        Assert.True(PumpUntil(Function() Shamans(0).Moving))
    End Sub

    ''' <summary>
    ''' Shaman 0 starts at x 262, so passing 272 means at least ten pixels walked. After release it
    ''' must stand, and five further frames must leave x unchanged.
    ''' </summary>
    <Fact>
    Public Sub Job03_AnArrowKeyWalksTheShamanAndReleasingItStops()
        World.Start()
        Hold(Keys.Right)
        Assert.True(RunUntil(Function() Shamans(0).Xpos > 272))
        Assert.Equal(cSprManager.E_CurrentShamanAction.A_Walk, Shamans(0).ShaAction)
        Release(Keys.Right)
        Assert.True(RunUntil(Function() Not Shamans(0).Moving))
        Assert.Equal(cSprManager.E_CurrentShamanAction.A_Stand, Shamans(0).ShaAction)
        Dim x = Shamans(0).Xpos
        Frames(5)
        Assert.Equal(x, Shamans(0).Xpos)
    End Sub

    ''' <summary>
    ''' Rennel stands 8 pixels right of shaman 0 at x 262, inside reach. A hit must cost 30 to 35
    ''' health and play one of attack1.wav to attack5.wav from sounds\general.
    ''' </summary>
    <Fact>
    Public Sub Job04_AHitAndAKickInReachDealDamageWithASound()
        World.Start()
        Shamans(0).CurrentDirection = cSprManager.E_Direction.Right
        Place(1, "Rennel", 270, 262)
        Dim heard = Sounds(Sub()
                               Hold(Keys.Z)
                               Assert.True(RunUntil(Function() Shamans(1).Health < 1000))
                               Release(Keys.Z)
                           End Sub)
        Assert.InRange(1000 - Shamans(1).Health, 30, 35)
        Assert.Matches("sounds\\general\\attack[1-5]\.wav", heard)

        Dim before = Shamans(1).Health
        ' The kick is pressed only once the hit's cooldown has run out and the shaman stands
        ' again, since a press during either is not acted on.
        Assert.True(RunUntil(Function() Shamans(0).Cooldown = 0 AndAlso Shamans(0).ShaAction = cSprManager.E_CurrentShamanAction.A_Stand))
        Hold(Keys.X)
        Assert.True(RunUntil(Function() Shamans(1).Health < before))
        Release(Keys.X)
        Assert.InRange(before - Shamans(1).Health, 50, 66)

        ' Rennel's swing lands too, but it is his own client that reports it, not this one.
        Shamans(1).CurrentDirection = cSprManager.E_Direction.Left
        Shamans(1).CurrentFrame = 0
        heard = Sounds(Sub()
                           ' The event names the Red tribe facing left, which is Rennel turned
                           ' toward shaman 0. Its sound must play, yet shaman 0's health must stay
                           ' at 1000 for half a second.
                           MyClient.EVT_Meelee_Event(cSprManager.E_Tribe.Red, cSprManager.E_SpriteType.MeeleeHit, cSprManager.E_Direction.Left)
                           Assert.True(RunUntil(Function() Shamans(1).ShaAction = cSprManager.E_CurrentShamanAction.A_Stand))
                       End Sub)
        Assert.Matches("attack[1-5]\.wav", heard)
        Assert.False(PumpUntil(Function() Shamans(0).Health < 1000, 0.5))
    End Sub

    ''' <summary>
    ''' Rennel is 100 pixels right of the caster, and one frame of C is a single key press. The cast
    ''' must take 70 mana, from 1000 to 930, and play blastcast1 or blastcast2. Once the blast
    ''' arrives it must deal 34 to 47.
    ''' </summary>
    <Fact>
    Public Sub Job05_ACastBlastFliesAndHitsTheOpponent()
        World.Start()
        Shamans(0).CurrentDirection = cSprManager.E_Direction.Right
        Place(1, "Rennel", 362, 262)
        Dim heard = Sounds(Sub()
                               Hold(Keys.C)
                               Frames(1)
                               Release(Keys.C)
                               Assert.True(PumpUntil(Function() Shamans(0).Mana < 1000))
                           End Sub)
        Assert.Equal(930, Shamans(0).Mana)
        Assert.Equal(cSprManager.E_CurrentShamanAction.A_SpellCast, Shamans(0).ShaAction)
        Assert.Matches("sounds\\spells\\blastcast[12]\.wav", heard)
        Assert.True(RunUntil(Function() Shamans(1).Health < 1000))
        Assert.InRange(1000 - Shamans(1).Health, 34, 47)
    End Sub

    ''' <summary>
    ''' A raw peer on the game port sends Rennel's walk. Rennel's x must fall below 452, the server
    ''' must count two connections, and the peer must get its own bytes back in one read. After the
    ''' peer closes, the count must return to 1 and the game's own client must still move.
    ''' </summary>
    <Fact>
    Public Sub Job06_AnotherPlayerOnThePortMovesOnScreenAndMayLeave()
        World.Start()
        Dim peer As New TcpClient("127.0.0.1", Port)
        Dim sent = RennelWalksLeft()
        peer.GetStream().Write(sent, 0, sent.Length)
        Assert.True(RunUntil(Function() Shamans(1).Xpos < 452))
        Assert.Equal(2, ServerClientMgr.getNumConnections())
        Dim back(sent.Length - 1) As Byte
        Assert.Equal(sent.Length, peer.GetStream().Read(back, 0, back.Length))
        Assert.Equal(sent, back)

        peer.Close()
        Assert.True(RunUntil(Function() ServerClientMgr.getNumConnections() = 1))
        MyClient.Move_Shaman(True, cSprManager.E_Direction.Down)
        Assert.True(RunUntil(Function() Shamans(0).Moving))
    End Sub

    ''' <summary>
    ''' The clock starts before World.Start, so the 9.5 to 13 second window for the first ping
    ''' counter to reach 1 includes start-up time. Client 0 must be at 1 too, and the peer must
    ''' receive exactly the wire form of M_Ping.
    ''' </summary>
    <Fact>
    Public Sub Job07_TheServerPingsEveryClientEvery10Seconds()
        Dim clock = Diagnostics.Stopwatch.StartNew()
        World.Start()
        Dim peer As New TcpClient("127.0.0.1", Port)
        Assert.True(PumpUntil(Function() ServerClientMgr.getNumConnections() = 2))
        Assert.True(PumpUntil(Function() ServerClientMgr.getClient(1).MyPT = 1, 15))
        Assert.InRange(clock.Elapsed.TotalSeconds, 9.5, 13)
        Assert.Equal(1, ServerClientMgr.getClient(0).MyPT)
        Dim ping = Wire(New cMessage(cMessage.MESSAGES.M_Ping))
        Dim got(ping.Length - 1) As Byte
        peer.GetStream().Read(got, 0, got.Length)
        Assert.Equal(ping, got)
        peer.Close()
    End Sub

    ''' <summary>
    ''' Only debugger text added after the recorded length counts, so lines from start-up can't
    ''' satisfy the check. The trailing vbCrLf requires the whole line to be the message name.
    ''' </summary>
    <Fact>
    Public Sub Job08_TheDebuggerListsEachMessageReceived()
        World.Start()
        Dim lines = Debugger().Length
        MyClient.Meelee_Event(cSprManager.E_SpriteType.MeeleeHit, cSprManager.E_Direction.Down)
        Assert.True(PumpUntil(Function() Debugger().Substring(lines).Contains("M_MeeleeEvent" & vbCrLf)))
    End Sub

    ''' <summary>
    ''' Left is pressed after deactivation yet must not move the shaman for 0.3 seconds, while after
    ''' activation the same press must. A user close must then set EscB, and MainLoop must return
    ''' rather than run on.
    ''' </summary>
    <Fact>
    Public Sub Job09_KeysCountOnlyInTheActiveWindowAndClosingEndsTheLoop()
        World.Start()
        Raise("OnDeactivate", EventArgs.Empty)
        Hold(Keys.Left)
        Frames(3)
        Assert.False(PumpUntil(Function() Shamans(0).Moving, 0.3))
        Raise("OnActivated", EventArgs.Empty)
        Hold(Keys.Left)
        Assert.True(RunUntil(Function() Shamans(0).Moving))
        Release(Keys.Left)

        Raise("OnFormClosing", New FormClosingEventArgs(CloseReason.UserClosing, False))
        Assert.True(EscB)
        MainLoop()
    End Sub

    ''' <summary>
    ''' Uses a fresh cSpellMgr without starting the game. Lightning costs 133, and selecting Blast
    ''' afterwards replaces the cost with 20.
    ''' </summary>
    <Fact>
    Public Sub Job10_SelectMySpellSetsTheSpellAndItsCost()
        Dim spells As New cSpellMgr
        spells.SelectMySpell(cSprManager.E_SpriteType.Spell_Lightning)
        Assert.Equal(cSprManager.E_SpriteType.Spell_Lightning, spells.SelectedSpell)
        Assert.Equal(133, spells.SelectedSpellMana)
        spells.SelectMySpell(cSprManager.E_SpriteType.Spell_Blast)
        Assert.Equal(20, spells.SelectedSpellMana)
    End Sub

    ''' <summary>
    ''' The chat and init data must appear in the debugger in that order. getClient answers Nothing
    ''' for a slot with no connection, including one just closed, and after StopServer a connect to
    ''' the port must be refused.
    ''' </summary>
    <Fact>
    Public Sub Job11_TheServerChatsInitsCountsAndStops()
        World.Start()
        Dim lines = Debugger().Length
        ServerClientMgr.SEND_Message(0, "lobby", "hello")
        ServerClientMgr.getClient(0).MSG_InitData()
        Assert.True(PumpUntil(Function() Debugger().Substring(lines).Contains("M_ChatMessage" & vbCrLf & "M_InitData" & vbCrLf)))
        Assert.Null(ServerClientMgr.getClient(1))

        ServerClientMgr.connectionClosed(0)
        Assert.Equal(0, ServerClientMgr.getNumConnections())
        Assert.Null(ServerClientMgr.getClient(0))
        ServerClientMgr.StopServer()
        Assert.Throws(Of SocketException)(Function() New TcpClient("127.0.0.1", Port))
    End Sub

    ''' <summary>
    ''' Integers travel as four characters, low byte first, in two's complement: -5 is 0xFFFFFFFB,
    ''' so FB then three FF. convString2Int takes its argument ByRef and strips the four characters
    ''' it read, leaving "tail".
    ''' </summary>
    <Fact>
    Public Sub Job12_TheHelpersConvertPlaceAndLoad()
        Dim s = convInt2String(123456789)
        Assert.Equal(4, s.Length)
        Dim rest = s & "tail"
        Assert.Equal(123456789, convString2Int(rest))
        Assert.Equal("tail", rest)
        Assert.Equal(Chr(251) & StrDup(3, Chr(255)), convInt2String(-5))
        Assert.Equal(-5, convString2Int(Chr(251) & StrDup(3, Chr(255))))

        Dim small As New Bitmap(40, 30)
        Using g = Graphics.FromImage(small)
            g.Clear(Color.Red)
        End Using
        ' A 40 by 30 image placed in 100 by 100 lands at x 30 to 69, since (100 - 40) / 2 = 30,
        ' and at y 70 to 99. It is therefore centred across and bottom-aligned, with blue filling
        ' the rest.
        Dim placed = New Form1().iResize(small, New Size(100, 100), Color.Blue)
        Assert.Equal(Color.Red.ToArgb(), placed.GetPixel(30, 70).ToArgb())
        Assert.Equal(Color.Blue.ToArgb(), placed.GetPixel(29, 70).ToArgb())
        Assert.Equal(Color.Blue.ToArgb(), placed.GetPixel(30, 69).ToArgb())
        Assert.Equal(Color.Red.ToArgb(), placed.GetPixel(69, 99).ToArgb())

        ' A missing file must raise FileNotFoundException, and the level-1 mask must be pure green
        ' at (278, 309).
        Assert.Throws(Of IO.FileNotFoundException)(Function() SafeImageFromFile(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "level", "none.png")))
        Dim mask = CType(SafeImageFromFile(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "level", "levl1msk.png")), Bitmap)
        Assert.Equal(Color.FromArgb(0, 255, 0), mask.GetPixel(262 + 16, 262 + 47))
    End Sub

End Class
