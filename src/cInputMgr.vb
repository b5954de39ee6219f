' Turns keyboard state into game requests and applies shaman actions. MonitorInputs reads Z, X and
' C for melee hit, kick and spell cast, and reads the arrow keys for eight-way movement. It sends
' each result through Main.MyClient instead of moving the local shaman directly, and only touches
' the local slot's frame and cooldown itself. SetAction is the other half: given a shaman index
' and an action, it picks the animation and, for walking, moves the shaman if the level mask
' allows it. Both work on Main.Shamans, and MonitorInputs acts on the slot chosen by
' Main.MyShaman.
Imports MTV3D65

Public Class cInputMgr

    ''' <summary>
    ''' Latch set when an action is sent and cleared only once Z, X and C are all up, so holding a
    ''' key fires its action once instead of on every call.
    ''' </summary>
    Private ActionKeyDown As Boolean

    ''' <summary>
    ''' Set from outside this class; while False, MonitorInputs returns at once, so the cooldown
    ''' also stops counting down.
    ''' </summary>
    Public FormHasFocus As Boolean

    'Monitors the state of the inputs
    Public Sub MonitorInputs()

        'If the form window isn't active, then exit
        If FormHasFocus = False Then Exit Sub

        Dim PressedUp As Boolean = False
        Dim PressedDown As Boolean = False
        Dim PressedRight As Boolean = False
        Dim PressedLeft As Boolean = False
        ' Set once a down or up direction has been sent this call, so the later checks do not send
        ' a second move.
        Dim PressedVertical As Boolean = False

        'Check the game is InGame

        Select Case Main.GameMode

            Case Main.E_GameMode.E_Ingame

                'Check if the player has release the inputs
                If Not Main.Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_Z) And Not Main.Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_X) And Not Main.Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_C) Then
                    If ActionKeyDown = True Then ActionKeyDown = False
                End If


                'Meelee Hit Action
                If Main.Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_Z) Then
                    If ActionKeyDown = False Then
                        ' Cooldown set to 30 here is reduced by one at the end of this same call,
                        ' so it reads 29 afterwards and reaches 0 after 29 more calls; the next
                        ' melee can fire on the 30th call after this one.
                        If Main.Shamans(Main.MyShaman).Cooldown = 0 Then
                            ActionKeyDown = True
                            ' Restarting at frame 0 makes the new animation play from its first
                            ' sprite.
                            Main.Shamans(Main.MyShaman).CurrentFrame = 0
                            Main.MyClient.Meelee_Event(cSprManager.E_SpriteType.MeeleeHit, Main.Shamans(Main.MyShaman).CurrentDirection)
                            Main.Shamans(Main.MyShaman).Cooldown = 30
                        End If
                    End If

                ElseIf Main.Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_X) Then
                    'Meelee Kick Action
                    If ActionKeyDown = False Then
                        If Main.Shamans(Main.MyShaman).Cooldown = 0 Then
                            ActionKeyDown = True
                            Main.Shamans(Main.MyShaman).CurrentFrame = 0
                            Main.MyClient.Meelee_Event(cSprManager.E_SpriteType.MeeleeKick, Main.Shamans(Main.MyShaman).CurrentDirection)
                            Main.Shamans(Main.MyShaman).Cooldown = 30
                        End If
                    End If

                ElseIf Main.Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_C) Then
                    If ActionKeyDown = False Then
                        If Main.Shamans(Main.MyShaman).Cooldown = 0 Then
                            ' Mana must be strictly greater than the spell's cost, so equal mana
                            ' does not cast. This branch sets neither Cooldown nor CurrentFrame,
                            ' so only the ActionKeyDown latch limits repeated casts.
                            If Main.Shamans(Main.MyShaman).Mana > Main.SpellMgr.SelectedSpellMana Then
                                'Cast Spell Action
                                Main.MyClient.Meelee_Event(cSprManager.E_SpriteType.SpellCast, Main.Shamans(Main.MyShaman).CurrentDirection)
                                ' The cast animation event and the spell creation go out as two
                                ' separate requests, with the spell tagged by the local shaman
                                ' index.
                                Main.MyClient.Create_Spell(Main.SpellMgr.SelectedSpell, Main.MyShaman)
                                ActionKeyDown = True
                            End If
                        End If
                    End If
                End If

                'get the required movement direction
                If Main.Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_DOWN) Then PressedDown = True
                If Main.Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_UP) Then PressedUp = True
                If Main.Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_RIGHT) Then PressedRight = True
                If Main.Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_LEFT) Then PressedLeft = True

                ' Down wins over up. With left and right both held along with down, the first test
                ' fails and DownLeft is chosen because left is tested before right.
                If PressedDown = True And Not PressedLeft = True And Not PressedRight = True Then
                    Main.MyClient.Move_Shaman(True, cSprManager.E_Direction.Down)
                    PressedVertical = True
                Else
                    If PressedDown = True And PressedLeft = True Then
                        Main.MyClient.Move_Shaman(True, cSprManager.E_Direction.DownLeft)
                        PressedVertical = True
                    Else
                        If PressedDown = True And PressedRight = True Then
                            Main.MyClient.Move_Shaman(True, cSprManager.E_Direction.DownRight)
                            PressedVertical = True
                        End If
                    End If
                End If

                ' Up is considered only when no down move was sent, so holding up and down
                ' together moves down.
                If PressedVertical = False Then
                    If PressedUp = True And Not PressedLeft = True And Not PressedRight = True Then
                        Main.MyClient.Move_Shaman(True, cSprManager.E_Direction.Up)
                        PressedVertical = True
                    Else
                        If PressedUp = True And PressedLeft = True Then
                            Main.MyClient.Move_Shaman(True, cSprManager.E_Direction.UpLeft)
                            PressedVertical = True
                        Else
                            If PressedUp = True And PressedRight = True Then
                                Main.MyClient.Move_Shaman(True, cSprManager.E_Direction.UpRight)
                                PressedVertical = True
                            End If
                        End If
                    End If
                End If


                ' A plain sideways move is sent only when no vertical move was; with left and
                ' right both held, left wins.
                If PressedVertical = False Then
                    If PressedLeft = True Then
                        Main.MyClient.Move_Shaman(True, cSprManager.E_Direction.Left)

                    ElseIf PressedRight = True Then
                        Main.MyClient.Move_Shaman(True, cSprManager.E_Direction.Right)

                    End If
                End If

                ' With no arrow held, a stop request goes out only while the shaman is marked
                ' Moving, so idle calls do not resend it.
                If PressedUp = False And PressedLeft = False And PressedRight = False And PressedDown = False Then
                    If Main.Shamans(Main.MyShaman).Moving = True Then
                        Main.MyClient.Move_Shaman(False, cSprManager.E_Direction.Down)
                    End If
                End If

                ' Once-per-call countdown that gates the Z and X actions; it runs only in game
                ' mode and while the form has focus.
                If Main.Shamans(Main.MyShaman).Cooldown > 0 Then
                    Main.Shamans(Main.MyShaman).Cooldown -= 1
                End If

        End Select


    End Sub

    ''' <summary>
    ''' Requests are ignored while the shaman is in a melee hit, kick or spell cast action. This
    ''' method never leaves those three states, so only a change of ShaAction made elsewhere lets a
    ''' new action through.
    ''' </summary>
    Public Sub SetAction(ByVal sh As Integer, ByVal Act As cSprManager.E_CurrentShamanAction, ByVal direction As cSprManager.E_Direction)

        'set the state of the shaman

        If Not Main.Shamans(sh).ShaAction = cSprManager.E_CurrentShamanAction.A_MeeleeHit And Not Main.Shamans(sh).ShaAction = cSprManager.E_CurrentShamanAction.A_MeeleeKick And Not Main.Shamans(sh).ShaAction = cSprManager.E_CurrentShamanAction.A_SpellCast Then

            ' LastAction keeps the state being replaced, before the Select overwrites ShaAction.
            Main.Shamans(sh).LastAction = Main.Shamans(sh).ShaAction
            Select Case Act

                'Meelee Hit
                Case cSprManager.E_CurrentShamanAction.A_MeeleeHit

                    Main.Shamans(sh).ShaAction = cSprManager.E_CurrentShamanAction.A_MeeleeHit

                    Main.Shamans(sh).CurrentAnimation = Main.SpriteMgr.MeeleeHitSprites
                    Main.Shamans(sh).CurrentAnimationName = cSprManager.E_SpriteType.MeeleeHit
                Case cSprManager.E_CurrentShamanAction.A_MeeleeKick
                    'Meelee Kick
                    Main.Shamans(sh).ShaAction = cSprManager.E_CurrentShamanAction.A_MeeleeKick

                    Main.Shamans(sh).CurrentAnimation = Main.SpriteMgr.MeeleeKickSprites
                    Main.Shamans(sh).CurrentAnimationName = cSprManager.E_SpriteType.MeeleeKick

                Case cSprManager.E_CurrentShamanAction.A_SpellCast

                    ' The cast sound plays for whichever shaman index is passed in, local or
                    ' remote.
                    Main.SoundMgr.PlayBlastCast()

                    Main.Shamans(sh).ShaAction = cSprManager.E_CurrentShamanAction.A_SpellCast

                    Main.Shamans(sh).CurrentAnimation = Main.SpriteMgr.SpellCastingSprites
                    Main.Shamans(sh).CurrentAnimationName = cSprManager.E_SpriteType.SpellCast

                Case cSprManager.E_CurrentShamanAction.A_Stand

                    Main.Shamans(sh).ShaAction = cSprManager.E_CurrentShamanAction.A_Stand

                    Main.Shamans(sh).CurrentAnimation = Main.SpriteMgr.StandingSprites
                    Main.Shamans(sh).CurrentAnimationName = cSprManager.E_SpriteType.Standing

                ' Walking switches to the walking animation and stores the new direction before
                ' the path check, so a blocked shaman still turns and animates in place.
                Case cSprManager.E_CurrentShamanAction.A_Walk

                    Main.Shamans(sh).CurrentAnimation = Main.SpriteMgr.WalkingSprites
                    Main.Shamans(sh).CurrentAnimationName = cSprManager.E_SpriteType.Walking

                    Main.Shamans(sh).ShaAction = cSprManager.E_CurrentShamanAction.A_Walk
                    Main.Shamans(sh).CurrentDirection = direction

                    Dim S As cSprManager.S_Sprite

                    ' The sprite for the current frame supplies the width and height that
                    ' CheckGoodPath uses to place its probe.
                    S = Main.SpriteMgr.GetSprite(Main.Shamans(sh).ShaTribe, Main.Shamans(sh).CurrentDirection, Main.Shamans(sh).CurrentFrame, Main.Shamans(sh).CurrentAnimationName)

                    ' Each permitted step is WalkingSpeed × AccurateTimeElapsed × 0.2 per axis,
                    ' which is 0.84 with an elapsed value of 20. Diagonals add the full step on
                    ' both axes, about 1.19 in total.
                    Select Case direction
                        Case cSprManager.E_Direction.Down
                            ' CheckGoodPath takes Integer coordinates, so the Single position is
                            ' rounded before the probe; a False result leaves the position
                            ' unchanged.
                            If Main.MapMgr.CheckGoodPath(Main.Shamans(sh).Xpos, Main.Shamans(sh).Zpos, S, direction) = True Then
                                Main.Shamans(sh).Zpos += Main.WalkingSpeed * (Main.Engie.AccurateTimeElapsed * 0.2)
                            End If

                        Case cSprManager.E_Direction.Left
                            If Main.MapMgr.CheckGoodPath(Main.Shamans(sh).Xpos, Main.Shamans(sh).Zpos, S, direction) = True Then
                                Main.Shamans(sh).Xpos -= Main.WalkingSpeed * (Main.Engie.AccurateTimeElapsed * 0.2)
                            End If
                        Case cSprManager.E_Direction.Right
                            If Main.MapMgr.CheckGoodPath(Main.Shamans(sh).Xpos, Main.Shamans(sh).Zpos, S, direction) = True Then
                                Main.Shamans(sh).Xpos += Main.WalkingSpeed * (Main.Engie.AccurateTimeElapsed * 0.2)
                            End If
                        Case cSprManager.E_Direction.Up
                            If Main.MapMgr.CheckGoodPath(Main.Shamans(sh).Xpos, Main.Shamans(sh).Zpos, S, direction) = True Then
                                Main.Shamans(sh).Zpos -= Main.WalkingSpeed * (Main.Engie.AccurateTimeElapsed * 0.2)
                            End If

                        Case cSprManager.E_Direction.DownLeft
                            If Main.MapMgr.CheckGoodPath(Main.Shamans(sh).Xpos, Main.Shamans(sh).Zpos, S, direction) = True Then
                                Main.Shamans(sh).Xpos -= Main.WalkingSpeed * (Main.Engie.AccurateTimeElapsed * 0.2)
                                Main.Shamans(sh).Zpos += Main.WalkingSpeed * (Main.Engie.AccurateTimeElapsed * 0.2)
                            End If
                        Case cSprManager.E_Direction.DownRight
                            If Main.MapMgr.CheckGoodPath(Main.Shamans(sh).Xpos, Main.Shamans(sh).Zpos, S, direction) = True Then
                                Main.Shamans(sh).Zpos += Main.WalkingSpeed * (Main.Engie.AccurateTimeElapsed * 0.2)
                                Main.Shamans(sh).Xpos += Main.WalkingSpeed * (Main.Engie.AccurateTimeElapsed * 0.2)
                            End If
                        Case cSprManager.E_Direction.UpLeft
                            If Main.MapMgr.CheckGoodPath(Main.Shamans(sh).Xpos, Main.Shamans(sh).Zpos, S, direction) = True Then
                                Main.Shamans(sh).Zpos -= Main.WalkingSpeed * (Main.Engie.AccurateTimeElapsed * 0.2)
                                Main.Shamans(sh).Xpos -= Main.WalkingSpeed * (Main.Engie.AccurateTimeElapsed * 0.2)
                            End If
                        Case cSprManager.E_Direction.UpRight
                            If Main.MapMgr.CheckGoodPath(Main.Shamans(sh).Xpos, Main.Shamans(sh).Zpos, S, direction) = True Then
                                Main.Shamans(sh).Zpos -= Main.WalkingSpeed * (Main.Engie.AccurateTimeElapsed * 0.2)
                                Main.Shamans(sh).Xpos += Main.WalkingSpeed * (Main.Engie.AccurateTimeElapsed * 0.2)
                            End If
                    End Select

            End Select


        End If
    End Sub

End Class
