' Holds the game's shared state that the other classes reach through Main: the four shaman slots,
' the manager objects and the TV3D engine objects. Initialize starts the engine inside the form's
' render control. It builds the sprite and spell managers before filling the shaman slots, because
' each slot takes its standing animation from SpriteMgr. It then starts networking, creates the
' level, map and sound managers and loads the level. It ends by calling MainLoop, which keeps
' control until EscB becomes True, so Initialize does not return while the game runs.
Imports MTV3D65

Public Module Main

#Region "Shamans"

    Public Structure S_Shamans

        Dim Xpos As Single
        Dim Zpos As Single
        Dim Moving As Boolean
        Dim PlayerName As String
        Dim Health As Single
        Dim Mana As Single
        Dim RenderOrder As Integer
        Dim Alive As Boolean

        Dim Cooldown As Integer
        Dim SndCooldown As Integer
        Dim IsPlaying As Boolean

        Dim CurrentDirection As cSprManager.E_Direction
        Dim CurrentAnimation As cSprManager.S_SpriteGroup
        Dim CurrentAnimationName As cSprManager.E_SpriteType
        Dim CurrentFrame As Integer

        Dim ShaTribe As cSprManager.E_Tribe
        Dim ShaAction As cSprManager.E_CurrentShamanAction
        Dim LastAction As cSprManager.E_CurrentShamanAction 'Was necessary so that melee hits are not fired as long as key is down

    End Structure

    ''' <summary>
    ''' Four slots, indexes 0 to 3, one per tribe value set in Initialize; spell collision checks
    ''' look only at the first NumPlayers of them.
    ''' </summary>
    Public Shamans(3) As S_Shamans

#End Region

#Region "Enums"

    Public Enum E_GameMode
        E_Ingame = 1
    End Enum

#End Region

    Public SpriteMgr As cSprManager
    Public InpMgr As New cInputMgr

    Public GameMode As E_GameMode
    Public Level As cInLevel
    Public MapMgr As cLevelManager
    Public SpellMgr As cSpellMgr
    Public SoundMgr As cSoundMgr

    ''' <summary>
    ''' Scaled by frame time in SetAction: a step is WalkingSpeed × AccurateTimeElapsed × 0.2, so an
    ''' elapsed value of 20 gives 0.21 × 4 = 0.84 map pixels.
    ''' </summary>
    Public WalkingSpeed As Single = 0.21
    Public RunningSpeed As Single = 0.24

    ''' <summary>
    ''' MainLoop runs while this is False; setting it True ends the loop.
    ''' </summary>
    Public EscB As Boolean

    ''' <summary>
    ''' Index into Shamans of the locally controlled shaman; input handling reads its cooldown, mana
    ''' and direction from this slot.
    ''' </summary>
    Public MyShaman As Integer

    Public NumPlayers As Integer
    Public GameHost As Boolean

    Public ServerClientMgr As cClientManager
    Public MyClient As cClientClient


    Public TexFactory As New MTV3D65.TVTextureFactory
    Public Engie As New MTV3D65.TVEngine
    Public Cam As New MTV3D65.TVCamera
    Public Inp As New MTV3D65.TVInputEngine
    Public Scene As New MTV3D65.TVScene
    Public Tv2DUI As New MTV3D65.TVScreen2DImmediate
    Public Tv2Txt As New MTV3D65.TVScreen2DText
    Public TVGlob As New MTV3D65.TVGlobals


    Public Sub Initialize()

        Engie.Init3DWindowed(My.Forms.Form1.Render.Handle)
        Engie.SetWatermarkParameters(CType(3, CONST_TV_WATERMARKPLACE), 1.01)
        Engie.DisplayFPS(False)

        Inp.Initialize(True, True)
        Tv2DUI.Settings_SetTextureFilter(CType(1, CONST_TV_TEXTUREFILTER))
        Scene.SetShadeMode(CType(1, CONST_TV_SHADEMODE))
        Scene.SetTextureFilter(CType(1, CONST_TV_TEXTUREFILTER))
        Scene.SetShadowParameters(TVGlob.RGBA(0.0, 0.0, 0.0, 0.3), True)

        SpriteMgr = New cSprManager
        SpellMgr = New cSpellMgr
        SpellMgr.SelectMySpell(SpellMgr.SelectedSpell)

        ' Every slot gets the tribe whose value equals its index; slots 0 and 1 are then
        ' overwritten below.
        For i As Integer = 0 To 3
            Shamans(i).ShaTribe = CType(i, cSprManager.E_Tribe)
            Shamans(i).CurrentAnimationName = cSprManager.E_SpriteType.Standing
            Shamans(i).CurrentAnimation = SpriteMgr.StandingSprites
        Next i

        GameMode = E_GameMode.E_Ingame

        NumPlayers = 2

        Shamans(0).Zpos = 262
        Shamans(0).Xpos = 262
        Shamans(0).PlayerName = "Tovrak"
        Shamans(0).Health = 1000.0
        Shamans(0).Mana = 1000.0
        Shamans(0).IsPlaying = True
        Shamans(0).Alive = True
        Shamans(0).CurrentAnimation = SpriteMgr.StandingSprites
        Shamans(0).ShaTribe = cSprManager.E_Tribe.Blue

        Shamans(1).Zpos = 282
        Shamans(1).Xpos = 462
        Shamans(1).PlayerName = "Rennel"
        Shamans(1).Health = 1000.0
        Shamans(1).Mana = 1000.0
        Shamans(1).IsPlaying = True
        Shamans(1).Alive = True
        Shamans(1).CurrentAnimation = SpriteMgr.StandingSprites
        Shamans(1).ShaTribe = cSprManager.E_Tribe.Red

        org.wildman.simplesock.SSClient.InitDispatcher()

        GameHost = True


        ' The host takes slot 0 and opens the server on port 7600 before its own client connects
        ' to it; a non-host takes slot 1 and only connects.
        If GameHost = True Then
            MyShaman = 0
            ServerClientMgr = New cClientManager(7600)
            MyClient = New cClientClient
            MyClient.Connect("127.0.0.1", 7600)
        Else
            MyShaman = 1

            MyClient = New cClientClient
            MyClient.Connect("127.0.0.1", 7600)
        End If


        Level = New cInLevel
        MapMgr = New cLevelManager

        SoundMgr = New cSoundMgr

        ' LoadLevel derives the mask file from this path, so levl1msk.png must sit beside it.
        MapMgr.LoadLevel(Application.StartupPath & "\level\levl1.png")

        frmDebugger.Visible = True


        MainLoop()

    End Sub

    Public Sub MainLoop()

        ' DoEvents lets the form process its messages between frames, so input and focus changes
        ' keep arriving.
        While EscB = False
            Select Case GameMode
                Case E_GameMode.E_Ingame
                    Level.Render()
            End Select
            Application.DoEvents()

        End While

    End Sub


End Module
