' Draws one frame of a level per Render call and advances shaman state while it draws. Render
' clears the screen and polls input. A 2D pass then draws the map, the shamans back to front and
' the spells, and a text pass draws names and the HUD, before the frame is presented and the
' thread pauses. RenderShamen steps animations, sound cooldowns, mana regeneration and melee
' damage, so each call changes the shared Shamans array; it calls GetRenderOrder first to sort
' them by depth. The constructor creates the font and HUD textures these draws use.
Imports MTV3D65

Public Class cInLevel


    ''' <summary>
    ''' One accumulator shared by every shaman in the loop. Each playing shaman adds to it, and
    ''' whichever pushes it past 10 advances its own frame and resets it.
    ''' </summary>
    Private FrameElapsed As Single

    Private nF As Integer
    Private HUD As Integer
    Private HUD_Blast As Integer
    Private HUD_LB As Integer

    ''' <summary>
    ''' Four shaman indices in back-to-front draw order, filled by GetRenderOrder; entries past the
    ''' number of playing shamans keep values from earlier calls.
    ''' </summary>
    Private RenderOrder(3) As Integer

    Public Sub Render()
        Engie.Clear()
        InpMgr.MonitorInputs()

        ' Draw order sets layering: the map goes first, then shamans, then spells, each covering
        ' what came before. The text pass follows, so names and the HUD sit on top.
        Tv2DUI.Action_Begin2D() ' start level.odraw
        MapMgr.RenderLevel()
        RenderShamen()
        SpellMgr.RenderSpells()
        Tv2DUI.Action_End2D()

        Tv2Txt.Action_BeginText()
        RenderShamenNames()
        RenderHUD()
        Tv2Txt.Action_EndText()

        Engie.RenderToScreen()
        ' A fixed 13 ms pause per frame caps the loop at about 77 frames per second.
        Threading.Thread.Sleep(13)
    End Sub
    Public Sub New()
        nF = Tv2Txt.NormalFont_Create("Arial", "Arial", 12, False, False, False)

        ' All three textures use the same colour key; the 270x70 panel and the 37x37 icons match
        ' the rectangles RenderHUD draws them into.
        HUD = TexFactory.LoadTexture(Application.StartupPath & "\texture\hud.png", "HUD", 270, 70, CType(-327764, CONST_TV_COLORKEY))
        HUD_Blast = TexFactory.LoadTexture(Application.StartupPath & "\texture\hud_blast.png", "HUDLAST", 37, 37, CType(-327764, CONST_TV_COLORKEY))
        HUD_LB = TexFactory.LoadTexture(Application.StartupPath & "\texture\hud_lb.png", "HUDLB", 37, 37, CType(-327764, CONST_TV_COLORKEY))
    End Sub
    Public Sub RenderShamenNames()
        Dim I As Integer

        For I = 0 To 3
            If Shamans(I).IsPlaying Then
                ' The name starts 13 px right of Xpos, moved left one pixel per character, so
                ' "Bob" at Xpos 100 starts at x 110; Zpos serves as the screen y.
                Tv2Txt.NormalFont_DrawText(Shamans(I).PlayerName, Shamans(I).Xpos + 13 - Shamans(I).PlayerName.Length, Shamans(I).Zpos, TVGlob.RGBA(1.0, 1.0, 1.0, 1.0), nF)
                'Rendering the names seems to make your computer work a lot more than it should
                'CPU usage jumps way up, need to find a different way of doing this.
            End If
        Next
    End Sub

    Public Sub RenderHUD()
        'shaman 1
        If Shamans(0).IsPlaying Then
            ' Only shamans 0 and 1 get a panel; the second panel repeats the first one 72 px
            ' lower.
            Tv2DUI.Draw_Texture(HUD, 1, 1, 271, 71)
            ' The third argument is the right edge, not a width. Health 500 gives an edge at x
            ' 134, and health 1000 one at 209, left of the icon.
            Tv2DUI.Draw_FilledBox(59, 26, Shamans(0).Health * 0.15 + 59, 29, TVGlob.RGBA(0.0, 1.0, 0.0, 1.0))

            ' The mana bar's right edge is 4 px further right than the health formula gives. Mana
            ' 0 draws 59 to 63, and mana 1000 reaches 213.
            Tv2DUI.Draw_FilledBox(59, 51, Shamans(0).Mana * 0.15 + 63, 54, TVGlob.RGBA(0.0, 0.0, 1.0, 1.0))

            ' The selected-spell icon appears only in the panel of the local player's shaman.
            If MyShaman = 0 Then


                If SpellMgr.SelectedSpell = cSprManager.E_SpriteType.Spell_Blast Then
                    Tv2DUI.Draw_Texture(HUD_Blast, 219, 22, 256, 59)
                ElseIf SpellMgr.SelectedSpell = cSprManager.E_SpriteType.Spell_Lightning Then
                    Tv2DUI.Draw_Texture(HUD_LB, 219, 22, 256, 59)
                End If
            End If
        End If
        'shaman 2
        If Shamans(1).IsPlaying Then
            Tv2DUI.Draw_Texture(HUD, 1, 73, 271, 144)
            Tv2DUI.Draw_FilledBox(59, 99, Shamans(1).Health * 0.15 + 59, 102, TVGlob.RGBA(0.0, 1.0, 0.0, 1.0))
            Tv2DUI.Draw_FilledBox(59, 124, Shamans(1).Mana * 0.15 + 63, 127, TVGlob.RGBA(0.0, 0.0, 1.0, 1.0))

            If MyShaman = 1 Then
                If SpellMgr.SelectedSpell = cSprManager.E_SpriteType.Spell_Blast Then
                    Tv2DUI.Draw_Texture(HUD_Blast, 218, 94, 255, 131)
                ElseIf SpellMgr.SelectedSpell = cSprManager.E_SpriteType.Spell_Lightning Then
                    Tv2DUI.Draw_Texture(HUD_LB, 218, 94, 255, 131)
                End If
            End If
        End If
    End Sub


    Public Sub RenderShamen()
        Dim I As Integer, C As Integer
        Dim SprIMG As cSprManager.S_Sprite
        Dim SprINT As Integer

        GetRenderOrder()

        ' Only the first NumPlayers entries of RenderOrder are drawn, back to front.
        For C = 0 To NumPlayers - 1
            I = RenderOrder(C)

            If Shamans(I).IsPlaying Then
                ' While moving, the shaman is set to the walk action in its current direction on
                ' every frame.
                If Shamans(I).Moving Then InpMgr.SetAction(I, cSprManager.E_CurrentShamanAction.A_Walk, Shamans(I).CurrentDirection)

                ' The addition is 0.12 times the elapsed time. With an elapsed value of 16, each
                ' addition is 1.92, so the sixth one passes 10 and advances a frame.
                FrameElapsed += 0.2 * (Engie.AccurateTimeElapsed() * 0.6)
                If FrameElapsed > 10 Then
                    FrameElapsed = 0
                    Shamans(I).CurrentFrame += 1

                    ' The cooldown and mana regeneration tick with animation frames, not with
                    ' render calls; mana rises by 1 per tick up to 1000.
                    If Shamans(I).SndCooldown > 0 Then Shamans(I).SndCooldown -= 1
                    If Shamans(I).Mana < 1000 Then Shamans(I).Mana += 1
                End If

                ' Frames run from 0 to AnimSize inclusive. Hit, kick and cast play once and then
                ' fall back to standing, while other actions loop.
                If Shamans(I).CurrentFrame > Shamans(I).CurrentAnimation.AnimSize Then
                    Shamans(I).CurrentFrame = 0
                    If Shamans(I).ShaAction = cSprManager.E_CurrentShamanAction.A_MeeleeHit Or Shamans(I).ShaAction = cSprManager.E_CurrentShamanAction.A_MeeleeKick Or _
                    Shamans(I).ShaAction = cSprManager.E_CurrentShamanAction.A_SpellCast Then
                        Shamans(I).ShaAction = cSprManager.E_CurrentShamanAction.A_Stand
                        Shamans(I).CurrentAnimation = SpriteMgr.StandingSprites
                        Shamans(I).CurrentAnimationName = cSprManager.E_SpriteType.Standing
                    End If
                End If

                'melee check
                If Shamans(I).ShaAction = cSprManager.E_CurrentShamanAction.A_MeeleeHit Or Shamans(I).ShaAction = cSprManager.E_CurrentShamanAction.A_MeeleeKick Then
                    ' The hit is tested while frame 2 is current, which spans several render
                    ' calls. Setting SndCooldown to 3 stops repeat damage until three frame ticks
                    ' pass.
                    If Shamans(I).CurrentFrame = 2 Then
                        ' A result of -1 means no target was hit; any other value is the target
                        ' passed to Inflict_Damage.
                        SprINT = SpriteMgr.CheckMeeleeHit(Shamans(I))

                        If SprINT <> -1 Then
                            If Shamans(I).SndCooldown = 0 Then
                                Shamans(I).SndCooldown = 3
                                SoundMgr.PlayMeleeAtk()

                                ' Only the attacker's own client reports the damage.
                                If Shamans(I).ShaAction = cSprManager.E_CurrentShamanAction.A_MeeleeHit Then
                                    If I = MyShaman Then MyClient.Inflict_Damage(SprINT, RNDI(30, 35))
                                ElseIf Shamans(I).ShaAction = cSprManager.E_CurrentShamanAction.A_MeeleeKick Then
                                    If I = MyShaman Then MyClient.Inflict_Damage(SprINT, RNDI(50, 66))
                                End If
                            End If
                        End If
                    End If
                End If

                SprIMG = SpriteMgr.GetSprite(Shamans(I).ShaTribe, Shamans(I).CurrentDirection, Shamans(I).CurrentFrame, Shamans(I).CurrentAnimationName)
                ' The shadow blob is as wide as the sprite and 7 px tall, from 3 px above the
                ' sprite's bottom to 4 px below it.
                Tv2DUI.Draw_Texture(SpriteMgr.ShaBlob, Shamans(I).Xpos, Shamans(I).Zpos + SprIMG.Height - 3, Shamans(I).Xpos + SprIMG.Width, Shamans(I).Zpos + SprIMG.Height + 4)

                ' For left-facing directions the left and right edges are passed swapped, so the
                ' same image is drawn mirrored.
                If Shamans(I).CurrentDirection = cSprManager.E_Direction.UpLeft Or Shamans(I).CurrentDirection = cSprManager.E_Direction.Left Or Shamans(I).CurrentDirection = cSprManager.E_Direction.DownLeft Then
                    Tv2DUI.Draw_Texture(SprIMG.ImgRef, Shamans(I).Xpos + SprIMG.Width, Shamans(I).Zpos, Shamans(I).Xpos, Shamans(I).Zpos + SprIMG.Height)
                Else
                    Tv2DUI.Draw_Texture(SprIMG.ImgRef, Shamans(I).Xpos, Shamans(I).Zpos, Shamans(I).Xpos + SprIMG.Width, Shamans(I).Zpos + SprIMG.Height)
                End If
            End If
        Next

    End Sub
    ''' <summary>
    ''' Each rank is the number of other playing shamans with a lower rounded Zpos, or the same one
    ''' and a lower index. Non-playing shamans keep rank 0.
    ''' </summary>
    Public Sub GetRenderOrder()
        Dim I As Integer, X As Integer, Y As Integer, ZPos As Integer

        'reset order --> not sure aobut this through.. *ugh*
        For X = 0 To 3
            ' Ranks are built with +=, so they must be zeroed every call.
            Shamans(X).RenderOrder = 0
        Next

        'get render order
        For Y = 0 To 3
            If Shamans(Y).IsPlaying Then
                ' CInt rounds, so shamans less than half a unit apart compare as equal and fall
                ' through to the index tie-break.
                ZPos = CInt(Shamans(Y).Zpos)

                For X = 0 To 3
                    If Y <> X Then
                        If Shamans(X).IsPlaying Then
                            ' A larger Zpos ranks later and is drawn in front. On equal rounded
                            ' Zpos the higher index ranks later, which keeps ranks of playing
                            ' shamans distinct, 0 to n-1.
                            If ZPos > CInt(Shamans(X).Zpos) OrElse (ZPos = CInt(Shamans(X).Zpos) AndAlso Y > X) Then
                                Shamans(Y).RenderOrder += 1
                            End If
                        End If
                    End If
                Next
            End If
        Next

        'fill render order array.
        I = 0
        For X = 0 To 3
            For Y = 0 To 3
                If Shamans(Y).RenderOrder = I Then
                    RenderOrder(I) = Y
                    I += 1
                End If
            Next
        Next

    End Sub
    ''' <summary>
    ''' Scans the first NumPlayers shamans and returns the first whose tribe matches, whether or not
    ''' it is playing, or -1 if none match.
    ''' </summary>
    Public Function GetShaman(ByVal s_t As cSprManager.E_Tribe) As Integer
        Dim I As Integer

        For I = 0 To NumPlayers - 1
            If Shamans(I).ShaTribe = s_t Then Return I
        Next

        Return -1
    End Function
End Class
