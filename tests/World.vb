Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Threading
Imports org.wildman.simplesock

' The game's state lives in the Main module's globals, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Joins the game's parts as Main.Initialize does, on a free port and with the walk mask shipped
''' beside the tests (the test host's startup path holds no game data), and drives it.
''' </summary>
Module World
    Public Window As Form1
    Public Port As Integer

    Public Sub Start()
        ' Lets the messages still on their way to an earlier test's game land before it is reset.
        PumpUntil(Function() False, 0.3)
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext)
        Window = New Form1
        Engie.Init3DWindowed(Window.Render.Handle)
        Inp.Initialize(True, True)

        SpriteMgr = New cSprManager
        InpMgr = New cInputMgr
        SpellMgr = New cSpellMgr
        SpellMgr.SelectMySpell(SpellMgr.SelectedSpell)
        ReDim Shamans(3)
        For i As Integer = 0 To 3
            Shamans(i).ShaTribe = CType(i, cSprManager.E_Tribe)
            Shamans(i).CurrentAnimationName = cSprManager.E_SpriteType.Standing
            Shamans(i).CurrentAnimation = SpriteMgr.StandingSprites
        Next
        GameMode = E_GameMode.E_Ingame
        NumPlayers = 2
        EscB = False
        Place(0, "Tovrak", 262, 262)
        Place(1, "Rennel", 462, 282)

        SSClient.InitDispatcher()
        MyShaman = 0
        Port = FreePort()
        ServerClientMgr = New cClientManager(Port)
        MyClient = New cClientClient
        MyClient.Connect("127.0.0.1", Port)

        Level = New cInLevel
        MapMgr = New cLevelManager
        SoundMgr = New cSoundMgr
        MapMgr.LoadLevel(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "level", "levl1.png"))
        Assert.True(PumpUntil(Function() ServerClientMgr.getNumConnections() = 1))
        Raise("OnActivated", EventArgs.Empty)
        Frames(1)
    End Sub

    Public Sub Place(ByVal i As Integer, ByVal name As String, ByVal x As Single, ByVal z As Single)
        Shamans(i).PlayerName = name
        Shamans(i).Xpos = x
        Shamans(i).Zpos = z
        Shamans(i).Health = 1000
        Shamans(i).Mana = 1000
        Shamans(i).IsPlaying = True
        Shamans(i).Alive = True
    End Sub

    Public Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        FreePort = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function

    ''' <summary>Calls one of the game window's protected On... methods, as Windows Forms would.</summary>
    Public Sub Raise(ByVal method As String, ByVal e As EventArgs)
        GetType(Form).GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Window, {e})
    End Sub

    Public Sub Hold(ByVal key As Keys)
        Raise("OnKeyDown", New KeyEventArgs(key))
    End Sub

    Public Sub Release(ByVal key As Keys)
        Raise("OnKeyUp", New KeyEventArgs(key))
    End Sub

    ''' <summary>Handles the window's events, socket events among them, until done or 5 s.</summary>
    Public Function PumpUntil(ByVal done As Func(Of Boolean), Optional ByVal seconds As Double = 5) As Boolean
        Dim clock = Diagnostics.Stopwatch.StartNew()
        While Not done() AndAlso clock.Elapsed.TotalSeconds < seconds
            Application.DoEvents()
            Thread.Sleep(2)
        End While
        Return done()
    End Function

    ''' <summary>Runs MainLoop's body, one frame at a time, until done or 5 s.</summary>
    Public Function RunUntil(ByVal done As Func(Of Boolean)) As Boolean
        Return PumpUntil(Function()
                             Level.Render()
                             Return done()
                         End Function)
    End Function

    Public Sub Frames(ByVal n As Integer)
        For i As Integer = 1 To n
            Level.Render()
            Application.DoEvents()
        Next
    End Sub

    Public Function Debugger() As String
        Return Global.ShamanShowdown2.My.MyProject.Forms.frmDebugger.t_NetTraffic.Text
    End Function

    ''' <summary>The lines that the sound stand-in writes while the action runs.</summary>
    Public Function Sounds(ByVal action As Action) As String
        Dim before = Console.Out
        Dim heard As New IO.StringWriter
        Console.SetOut(heard)
        Try
            action()
        Finally
            Console.SetOut(before)
        End Try
        Return heard.ToString()
    End Function

    Public Function Wire(ByVal m As cMessage) As Byte()
        Return Text.Encoding.ASCII.GetBytes(m.buildMessage())
    End Function

    ''' <summary>The move message that a second player sends for the Red tribe.</summary>
    Public Function RennelWalksLeft() As Byte()
        Dim move As New cMessage(cMessage.MESSAGES.M_MoveEvent)
        move.addInt(cSprManager.E_Tribe.Red)
        move.addBoolean(True)
        move.addInt(cSprManager.E_Direction.Left)
        Return Wire(move)
    End Function
End Module
