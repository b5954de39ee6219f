' Loads every character and spell-effect animation frame as a texture when the class is
' constructed, then serves frames to callers and checks melee hits between shamans. The
' constructor calls AddSprite once per frame, and each call appends an S_Sprite to one of six
' S_SpriteGroup fields chosen by sprite type. GetSprite later scans one group for the frame whose
' tribe, direction and frame index all match. CheckMeeleeHit reads the shared Main.Shamans array
' and the frame sizes stored here to test whether an attacker's reach point lands inside an
' enemy's box. TexFactory must be ready before New runs, because every frame is loaded as a
' texture during construction.
Imports MTV3D65

Public Class cSprManager
    ''' <summary>
    ''' AddSprite and GetSprite handle six of these values. Spell_Lightning has no group, so
    ''' AddSprite ignores it and GetSprite finds nothing for it.
    ''' </summary>
    Public Enum E_SpriteType
        Walking
        Standing
        MeeleeHit
        MeeleeKick
        SpellCast
        Spell_Blast = 100
        Spell_Lightning = 101
    End Enum

    ''' <summary>
    ''' Any (100) tags spell-effect frames shared by all tribes. GetSprite compares tribes for exact
    ''' equality, so blast frames are found only when the caller passes Any. No frames are loaded
    ''' here for Yellow or Green.
    ''' </summary>
    Public Enum E_Tribe
        Blue
        Red
        Yellow
        Green
        Any = 100
    End Enum

    Public Enum E_CurrentShamanAction
        A_Stand
        A_Walk
        A_MeeleeHit
        A_MeeleeKick
        A_SpellCast
    End Enum

    ''' <summary>
    ''' Values run 0 to 7 in the order listed. Frames are loaded only for the first five, and
    ''' GetSprite folds the three left-facing values onto their right-facing counterparts.
    ''' </summary>
    Public Enum E_Direction
        Down
        DownRight
        Right
        UpRight
        Up
        Left
        DownLeft
        UpLeft
    End Enum

    ''' <summary>
    ''' Index is the frame number within one tribe-and-direction animation, starting at 0, not the
    ''' slot in the group's array. ImgRef holds the id returned by TexFactory.LoadTexture. Width and
    ''' Height are fixed per group: 42 by 47 for characters and 22 by 22 for blast frames.
    ''' </summary>
    Public Structure S_Sprite
        Dim Index As Integer
        Dim TribeInf As E_Tribe
        Dim ImgRef As Integer
        Dim Direction As E_Direction
        Dim Width As Integer
        Dim Height As Integer
    End Structure

    ''' <summary>
    ''' AnimSize is the highest frame index of one direction's animation. Sprite holds every tribe
    ''' and direction of the group in load order, and ImageCount counts the filled slots, which
    ''' equals the array's length after each AddSprite.
    ''' </summary>
    Public Structure S_SpriteGroup
        Dim AnimSize As Integer
        Dim Sprite() As S_Sprite
        Dim ImageCount As Integer
    End Structure
    ''' <summary>
    ''' These are structures, so assigning one to a local copies AnimSize and ImageCount, while the
    ''' Sprite array itself is still shared.
    ''' </summary>
    Public WalkingSprites, StandingSprites, MeeleeHitSprites, MeeleeKickSprites, SpellCastingSprites, SpellBlastSprites As S_SpriteGroup
    ''' <summary>
    ''' Texture id loaded at the end of the constructor, separately from the sprite groups.
    ''' </summary>
    Public ShaBlob As Integer
    Public Sub New()
        'set up animation sizes'
        WalkingSprites.AnimSize = 7
        ' Each AnimSize equals the top bound of the matching loading loops below. For example,
        ' walking loops run 0 To 7, which is 8 frames, last index 7. Kick loops run 0 To 4, last
        ' index 4, and spell-cast loops run 0 To 12, last index 12.
        StandingSprites.AnimSize = 3
        MeeleeHitSprites.AnimSize = 3
        MeeleeKickSprites.AnimSize = 4
        SpellBlastSprites.AnimSize = 2
        SpellCastingSprites.AnimSize = 12
        Dim a As Integer
        'Blue Shaman Standing Down'
        For a = 0 To 3
            ' The file number is a per-direction base plus the frame index, with each base
            ' stepping by the frame count. Blue standing Down uses Spr_1 to Spr_4, DownRight uses
            ' Spr_5 to Spr_8, and so on up to Up at Spr_17 to Spr_20.
            AddSprite(E_SpriteType.Standing, a, E_Tribe.Blue, E_Direction.Down, Application.StartupPath & "\spr\Spr_" & 1 + a & ".png")
        Next a
        'Standing DownRight
        For a = 0 To 3
            AddSprite(E_SpriteType.Standing, a, E_Tribe.Blue, E_Direction.DownRight, Application.StartupPath & "\spr\Spr_" & 5 + a & ".png")
        Next a
        'Standing Right
        For a = 0 To 3
            AddSprite(E_SpriteType.Standing, a, E_Tribe.Blue, E_Direction.Right, Application.StartupPath & "\spr\Spr_" & 9 + a & ".png")
        Next a
        'standing UpRight
        For a = 0 To 3
            AddSprite(E_SpriteType.Standing, a, E_Tribe.Blue, E_Direction.UpRight, Application.StartupPath & "\spr\Spr_" & 13 + a & ".png")
        Next a
        'standing up
        For a = 0 To 3
            AddSprite(E_SpriteType.Standing, a, E_Tribe.Blue, E_Direction.Up, Application.StartupPath & "\spr\Spr_" & 17 + a & ".png")
        Next a
        'Walking down
        For a = 0 To 7
            ' Walking uses blocks of 8 files. Blue Down is Spr_700 to Spr_707, DownRight starts at
            ' 708, and the blocks continue in steps of 8.
            AddSprite(E_SpriteType.Walking, a, E_Tribe.Blue, E_Direction.Down, Application.StartupPath & "\spr\Spr_" & 700 + a & ".png")
        Next a
        'Walking DownRight
        For a = 0 To 7
            AddSprite(E_SpriteType.Walking, a, E_Tribe.Blue, E_Direction.DownRight, Application.StartupPath & "\spr\Spr_" & 708 + a & ".png")
        Next a

        'Walking Right
        For a = 0 To 7
            AddSprite(E_SpriteType.Walking, a, E_Tribe.Blue, E_Direction.Right, Application.StartupPath & "\spr\Spr_" & 716 + a & ".png")
        Next a

        ' Walking UpRight
        For a = 0 To 7
            AddSprite(E_SpriteType.Walking, a, E_Tribe.Blue, E_Direction.UpRight, Application.StartupPath & "\spr\Spr_" & 724 + a & ".png")
        Next a

        ' Walking Up
        For a = 0 To 7
            AddSprite(E_SpriteType.Walking, a, E_Tribe.Blue, E_Direction.Up, Application.StartupPath & "\spr\Spr_" & 732 + a & ".png")
        Next a

        ' MeeleeHit

        ' down
        For a = 0 To 3
            AddSprite(E_SpriteType.MeeleeHit, a, E_Tribe.Blue, E_Direction.Down, Application.StartupPath & "\spr\Spr_" & 81 + a & ".png")
        Next a
        'DownRight
        For a = 0 To 3
            AddSprite(E_SpriteType.MeeleeHit, a, E_Tribe.Blue, E_Direction.DownRight, Application.StartupPath & "\spr\Spr_" & 85 + a & ".png")
        Next a

        'Right
        For a = 0 To 3
            AddSprite(E_SpriteType.MeeleeHit, a, E_Tribe.Blue, E_Direction.Right, Application.StartupPath & "\spr\Spr_" & 89 + a & ".png")
        Next a

        ' UpRight
        For a = 0 To 3
            AddSprite(E_SpriteType.MeeleeHit, a, E_Tribe.Blue, E_Direction.UpRight, Application.StartupPath & "\spr\Spr_" & 93 + a & ".png")
        Next a

        ' Up
        For a = 0 To 3
            AddSprite(E_SpriteType.MeeleeHit, a, E_Tribe.Blue, E_Direction.Up, Application.StartupPath & "\spr\Spr_" & 97 + a & ".png")
        Next a

        ' MeeleeKick

        ' down
        For a = 0 To 4
            ' Kick animations have 5 frames per direction, so the bases step by 5: blue kick Down
            ' is Spr_520 to Spr_524.
            AddSprite(E_SpriteType.MeeleeKick, a, E_Tribe.Blue, E_Direction.Down, Application.StartupPath & "\spr\Spr_" & 520 + a & ".png")
        Next a
        'DownRight
        For a = 0 To 4
            AddSprite(E_SpriteType.MeeleeKick, a, E_Tribe.Blue, E_Direction.DownRight, Application.StartupPath & "\spr\Spr_" & 525 + a & ".png")
        Next a

        'Right
        For a = 0 To 4
            AddSprite(E_SpriteType.MeeleeKick, a, E_Tribe.Blue, E_Direction.Right, Application.StartupPath & "\spr\Spr_" & 530 + a & ".png")
        Next a

        ' UpRight
        For a = 0 To 4
            AddSprite(E_SpriteType.MeeleeKick, a, E_Tribe.Blue, E_Direction.UpRight, Application.StartupPath & "\spr\Spr_" & 535 + a & ".png")
        Next a

        ' Up
        For a = 0 To 4
            AddSprite(E_SpriteType.MeeleeKick, a, E_Tribe.Blue, E_Direction.Up, Application.StartupPath & "\spr\Spr_" & 540 + a & ".png")
        Next a


        'spell casting

        ' down
        For a = 0 To 12
            ' Spell-cast frames are loaded for the Blue tribe only, so a GetSprite call for Red
            ' with SpellCast finds no match and returns an empty sprite.
            AddSprite(E_SpriteType.SpellCast, a, E_Tribe.Blue, E_Direction.Down, Application.StartupPath & "\spr\Spr_" & 241 + a & ".png")
        Next a
        'DownRight
        For a = 0 To 12
            AddSprite(E_SpriteType.SpellCast, a, E_Tribe.Blue, E_Direction.DownRight, Application.StartupPath & "\spr\Spr_" & 254 + a & ".png")
        Next a

        'Right
        For a = 0 To 12
            AddSprite(E_SpriteType.SpellCast, a, E_Tribe.Blue, E_Direction.Right, Application.StartupPath & "\spr\Spr_" & 268 + a & ".png")
        Next a

        ' UpRight
        For a = 0 To 12
            AddSprite(E_SpriteType.SpellCast, a, E_Tribe.Blue, E_Direction.UpRight, Application.StartupPath & "\spr\Spr_" & 282 + a & ".png")
        Next a

        ' Up
        For a = 0 To 12
            AddSprite(E_SpriteType.SpellCast, a, E_Tribe.Blue, E_Direction.Up, Application.StartupPath & "\spr\Spr_" & 296 + a & ".png")
        Next a

        ' red standing
        'Red Shaman Standing Down'
        For a = 0 To 3
            ' Red frames follow the same direction order as Blue. Their file numbers continue
            ' after Blue's, with red standing running from Spr_21 to Spr_40.
            AddSprite(E_SpriteType.Standing, a, E_Tribe.Red, E_Direction.Down, Application.StartupPath & "\spr\Spr_" & 21 + a & ".png")
        Next a
        'Standing DownRight
        For a = 0 To 3
            AddSprite(E_SpriteType.Standing, a, E_Tribe.Red, E_Direction.DownRight, Application.StartupPath & "\spr\Spr_" & 25 + a & ".png")
        Next a
        'Standing Right
        For a = 0 To 3
            AddSprite(E_SpriteType.Standing, a, E_Tribe.Red, E_Direction.Right, Application.StartupPath & "\spr\Spr_" & 29 + a & ".png")
        Next a
        'standing UpRight
        For a = 0 To 3
            AddSprite(E_SpriteType.Standing, a, E_Tribe.Red, E_Direction.UpRight, Application.StartupPath & "\spr\Spr_" & 33 + a & ".png")
        Next a
        'standing up
        For a = 0 To 3
            AddSprite(E_SpriteType.Standing, a, E_Tribe.Red, E_Direction.Up, Application.StartupPath & "\spr\Spr_" & 37 + a & ".png")
        Next a


        ' Red Walking

        ' Walking down
        For a = 0 To 7
            AddSprite(E_SpriteType.Walking, a, E_Tribe.Red, E_Direction.Down, Application.StartupPath & "\spr\Spr_" & 740 + a & ".png")
        Next a
        'Walking DownRight
        For a = 0 To 7
            AddSprite(E_SpriteType.Walking, a, E_Tribe.Red, E_Direction.DownRight, Application.StartupPath & "\spr\Spr_" & 748 + a & ".png")
        Next a

        'Walking Right
        For a = 0 To 7
            AddSprite(E_SpriteType.Walking, a, E_Tribe.Red, E_Direction.Right, Application.StartupPath & "\spr\Spr_" & 756 + a & ".png")
        Next a

        ' Walking UpRight
        For a = 0 To 7
            AddSprite(E_SpriteType.Walking, a, E_Tribe.Red, E_Direction.UpRight, Application.StartupPath & "\spr\Spr_" & 764 + a & ".png")
        Next a

        ' Walking Up
        For a = 0 To 7
            AddSprite(E_SpriteType.Walking, a, E_Tribe.Red, E_Direction.Up, Application.StartupPath & "\spr\Spr_" & 772 + a & ".png")
        Next a


        ' MeeleeHit

        ' down
        For a = 0 To 3
            AddSprite(E_SpriteType.MeeleeHit, a, E_Tribe.Red, E_Direction.Down, Application.StartupPath & "\spr\Spr_" & 101 + a & ".png")
        Next a
        'DownRight
        For a = 0 To 3
            AddSprite(E_SpriteType.MeeleeHit, a, E_Tribe.Red, E_Direction.DownRight, Application.StartupPath & "\spr\Spr_" & 105 + a & ".png")
        Next a

        'Right
        For a = 0 To 3
            AddSprite(E_SpriteType.MeeleeHit, a, E_Tribe.Red, E_Direction.Right, Application.StartupPath & "\spr\Spr_" & 109 + a & ".png")
        Next a

        ' UpRight
        For a = 0 To 3
            AddSprite(E_SpriteType.MeeleeHit, a, E_Tribe.Red, E_Direction.UpRight, Application.StartupPath & "\spr\Spr_" & 113 + a & ".png")
        Next a

        ' Up
        For a = 0 To 3
            AddSprite(E_SpriteType.MeeleeHit, a, E_Tribe.Red, E_Direction.Up, Application.StartupPath & "\spr\Spr_" & 117 + a & ".png")
        Next a

        ' MeeleeKick

        ' down
        For a = 0 To 4
            AddSprite(E_SpriteType.MeeleeKick, a, E_Tribe.Red, E_Direction.Down, Application.StartupPath & "\spr\Spr_" & 545 + a & ".png")
        Next a
        'DownRight
        For a = 0 To 4
            AddSprite(E_SpriteType.MeeleeKick, a, E_Tribe.Red, E_Direction.DownRight, Application.StartupPath & "\spr\Spr_" & 550 + a & ".png")
        Next a

        'Right
        For a = 0 To 4
            AddSprite(E_SpriteType.MeeleeKick, a, E_Tribe.Red, E_Direction.Right, Application.StartupPath & "\spr\Spr_" & 555 + a & ".png")
        Next a

        ' UpRight
        For a = 0 To 4
            AddSprite(E_SpriteType.MeeleeKick, a, E_Tribe.Red, E_Direction.UpRight, Application.StartupPath & "\spr\Spr_" & 560 + a & ".png")
        Next a

        ' Up
        For a = 0 To 4
            AddSprite(E_SpriteType.MeeleeKick, a, E_Tribe.Red, E_Direction.Up, Application.StartupPath & "\spr\Spr_" & 565 + a & ".png")
        Next a


        ' add spell sprites start with blast

        'down
        For a = 0 To 2
            ' Blast frames are tagged E_Tribe.Any and have 3 frames per direction. They are read
            ' from the spell subfolder as blast_1 to blast_15.
            AddSprite(E_SpriteType.Spell_Blast, a, E_Tribe.Any, E_Direction.Down, Application.StartupPath & "\spr\spell\blast_" & 1 + a & ".png")
        Next a
        'DownRight
        For a = 0 To 2
            AddSprite(E_SpriteType.Spell_Blast, a, E_Tribe.Any, E_Direction.DownRight, Application.StartupPath & "\spr\spell\blast_" & 4 + a & ".png")
        Next a

        'Right
        For a = 0 To 2
            AddSprite(E_SpriteType.Spell_Blast, a, E_Tribe.Any, E_Direction.Right, Application.StartupPath & "\spr\spell\blast_" & 7 + a & ".png")
        Next a

        ' UpRight
        For a = 0 To 2
            AddSprite(E_SpriteType.Spell_Blast, a, E_Tribe.Any, E_Direction.UpRight, Application.StartupPath & "\spr\spell\blast_" & 10 + a & ".png")
        Next a

        ' Up
        For a = 0 To 2
            AddSprite(E_SpriteType.Spell_Blast, a, E_Tribe.Any, E_Direction.Up, Application.StartupPath & "\spr\spell\blast_" & 13 + a & ".png")
        Next a

        ' Unlike the sprite frames, this texture gets a fixed name and an explicit 42 by 7 size.
        ' It uses the same color key as the blast frames.
        ShaBlob = TexFactory.LoadTexture(Application.StartupPath & "\spr\shablob.png", "shablob", 42, 7, CType(-327764, CONST_TV_COLORKEY))
    End Sub
    ''' <summary>
    ''' Appends one frame to the group picked by toGrp. Each case follows the same steps: grow the
    ''' array by one, fill the new last slot, then bump ImageCount. A type with no Case, such as
    ''' Spell_Lightning, leaves every group unchanged.
    ''' </summary>
    Private Sub AddSprite(ByVal toGrp As E_SpriteType, ByVal Index As Integer, ByVal tribe As E_Tribe, ByVal dir As E_Direction, ByVal file As String)
        Select Case toGrp
            Case E_SpriteType.Walking
                ' ReDim to upper bound ImageCount gives ImageCount + 1 slots while keeping the old
                ' entries. For example, the first call resizes to Sprite(0) and fills slot 0, and
                ' then the count becomes 1.
                ReDim Preserve WalkingSprites.Sprite(WalkingSprites.ImageCount)
                Dim A As Integer = WalkingSprites.ImageCount
                WalkingSprites.Sprite(A).Direction = dir
                WalkingSprites.Sprite(A).TribeInf = tribe
                WalkingSprites.Sprite(A).Index = Index
                WalkingSprites.Sprite(A).Width = 42
                WalkingSprites.Sprite(A).Height = 47
                ' The texture name is "T" followed by RNDI(0, 10000). Frame width and height are
                ' set to 0 here, while the stored Width and Height are set on the lines above.
                WalkingSprites.Sprite(A).ImgRef = TexFactory.LoadTexture(file, "T" & RNDI(0, 10000), 0, 0, CType(-16777216, CONST_TV_COLORKEY))
                WalkingSprites.ImageCount += 1
            Case E_SpriteType.Standing
                ReDim Preserve StandingSprites.Sprite(StandingSprites.ImageCount)
                Dim A As Integer = StandingSprites.ImageCount
                StandingSprites.Sprite(A).Direction = dir
                StandingSprites.Sprite(A).TribeInf = tribe
                StandingSprites.Sprite(A).Index = Index
                StandingSprites.Sprite(A).Width = 42
                StandingSprites.Sprite(A).Height = 47
                StandingSprites.Sprite(A).ImgRef = TexFactory.LoadTexture(file, "T" & RNDI(0, 10000), 0, 0, CType(-16777216, CONST_TV_COLORKEY))
                StandingSprites.ImageCount += 1
            Case E_SpriteType.MeeleeHit
                ReDim Preserve MeeleeHitSprites.Sprite(MeeleeHitSprites.ImageCount)
                Dim A As Integer = MeeleeHitSprites.ImageCount
                MeeleeHitSprites.Sprite(A).Direction = dir
                MeeleeHitSprites.Sprite(A).TribeInf = tribe
                MeeleeHitSprites.Sprite(A).Index = Index
                MeeleeHitSprites.Sprite(A).Width = 42
                MeeleeHitSprites.Sprite(A).Height = 47
                MeeleeHitSprites.Sprite(A).ImgRef = TexFactory.LoadTexture(file, "T" & RNDI(0, 10000), 0, 0, CType(-16777216, CONST_TV_COLORKEY))
                MeeleeHitSprites.ImageCount += 1
            Case E_SpriteType.MeeleeKick
                ReDim Preserve MeeleeKickSprites.Sprite(MeeleeKickSprites.ImageCount)
                Dim A As Integer = MeeleeKickSprites.ImageCount
                MeeleeKickSprites.Sprite(A).Direction = dir
                MeeleeKickSprites.Sprite(A).TribeInf = tribe
                MeeleeKickSprites.Sprite(A).Index = Index
                MeeleeKickSprites.Sprite(A).Width = 42
                MeeleeKickSprites.Sprite(A).Height = 47
                MeeleeKickSprites.Sprite(A).ImgRef = TexFactory.LoadTexture(file, "T" & RNDI(0, 10000), 0, 0, CType(-16777216, CONST_TV_COLORKEY))
                MeeleeKickSprites.ImageCount += 1
            ' Blast frames differ from character frames in two ways: they use a 22 by 22 size and
            ' a different color key.
            Case E_SpriteType.Spell_Blast
                ReDim Preserve SpellBlastSprites.Sprite(SpellBlastSprites.ImageCount)
                Dim A As Integer = SpellBlastSprites.ImageCount
                SpellBlastSprites.Sprite(A).Direction = dir
                SpellBlastSprites.Sprite(A).TribeInf = tribe
                SpellBlastSprites.Sprite(A).Index = Index
                SpellBlastSprites.Sprite(A).Width = 22
                SpellBlastSprites.Sprite(A).Height = 22
                SpellBlastSprites.Sprite(A).ImgRef = TexFactory.LoadTexture(file, "T" & RNDI(0, 10000), 0, 0, CType(-327764, CONST_TV_COLORKEY))
                SpellBlastSprites.ImageCount += 1
            Case E_SpriteType.SpellCast
                ReDim Preserve SpellCastingSprites.Sprite(SpellCastingSprites.ImageCount)
                Dim A As Integer = SpellCastingSprites.ImageCount
                SpellCastingSprites.Sprite(A).Direction = dir
                SpellCastingSprites.Sprite(A).TribeInf = tribe
                SpellCastingSprites.Sprite(A).Index = Index
                SpellCastingSprites.Sprite(A).Width = 42
                SpellCastingSprites.Sprite(A).Height = 47
                SpellCastingSprites.Sprite(A).ImgRef = TexFactory.LoadTexture(file, "T" & RNDI(0, 10000), 0, 0, CType(-16777216, CONST_TV_COLORKEY))
                SpellCastingSprites.ImageCount += 1


        End Select
    End Sub
    ''' <summary>
    ''' Returns the first frame in the chosen group whose tribe, folded direction and frame index
    ''' all match. If nothing matches, it returns an empty S_Sprite.
    ''' </summary>
    Public Function GetSprite(ByVal tribe As E_Tribe, ByVal dir As E_Direction, ByVal index As Integer, ByVal sprType As E_SpriteType) As S_Sprite
        ' Sel is a copy of the chosen group. If sprType has no Case, Sel keeps its default of a
        ' Nothing array and ImageCount 0, so the loop below runs 0 To -1 and does not execute.
        Dim Sel As S_SpriteGroup
        Dim A As Integer
        Select Case sprType
            Case E_SpriteType.Standing
                Sel = StandingSprites
            Case E_SpriteType.Walking
                Sel = WalkingSprites
            Case E_SpriteType.MeeleeHit
                Sel = MeeleeHitSprites
            Case E_SpriteType.MeeleeKick
                Sel = MeeleeKickSprites
            Case E_SpriteType.Spell_Blast
                Sel = SpellBlastSprites
            Case E_SpriteType.SpellCast
                Sel = SpellCastingSprites
        End Select
        ' No left-facing frames are loaded, so Left, UpLeft and DownLeft reuse the Right, UpRight
        ' and DownRight frames.
        If dir = E_Direction.UpLeft Then dir = E_Direction.UpRight
        If dir = E_Direction.Left Then dir = E_Direction.Right
        If dir = E_Direction.DownLeft Then dir = E_Direction.DownRight
        ' This is a linear scan over the whole group, covering all tribes and directions. For
        ' example, red walking Down frame 2 sits at slot 42 (40 blue frames + 2) and is reached
        ' after 42 misses.
        For A = 0 To Sel.ImageCount - 1
            If Sel.Sprite(A).TribeInf = tribe AndAlso Sel.Sprite(A).Direction = dir AndAlso Sel.Sprite(A).Index = index Then
                Return Sel.Sprite(A)
            End If
        Next A
        ' For a structure, Nothing yields the default value: every field is 0, so ImgRef is 0,
        ' Width is 0, Direction is Down and tribe is Blue. Every loaded frame has a nonzero Width,
        ' so callers can check Width to detect a miss.
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the Main.Shamans slot of the first opponent hit by s's melee reach point, or -1 if
    ''' no opponent is hit. Slots are checked in order 0 to 3.
    ''' </summary>
    Public Function CheckMeeleeHit(ByVal s As Main.S_Shamans) As Integer
        Dim Px1, Px2, PZ1, PZ2 As Integer
        ' Reach points are offsets from s's position. The left-facing point is (Xpos + 16, Zpos +
        ' 16), and the right-facing point is (Xpos + 24, Zpos + 45).
        Px1 = s.Xpos + 16
        PZ1 = s.Zpos + 16
        Px2 = s.Xpos + 40 - 16
        PZ2 = s.Zpos + 45
        ' Four shaman slots are scanned. Each target's box comes from the Width and Height of the
        ' Sprite entry at CurrentFrame in its CurrentAnimation, so that index must be within the
        ' array's range.
        For A As Integer = 0 To 3
            ' A shaman of the same tribe as s is never hit, and this rule also excludes s itself.
            ' Shamans that are not playing are skipped as well.
            If Main.Shamans(A).ShaTribe <> s.ShaTribe AndAlso Main.Shamans(A).IsPlaying Then
                ' Only Left and Right are tested. Any other facing matches no Case, so the
                ' function returns -1. For Left, the point (Px1, PZ1) must fall inside the
                ' target's box, including its edges. Example: s at (100, 50) gives (116, 66),
                ' which is inside a 42 by 47 target at (80, 60), because x is in 80..122 and z is
                ' in 60..107.
                Select Case s.CurrentDirection
                    Case E_Direction.Left
                        'check x first

                        If Px1 <= Main.Shamans(A).Xpos + Main.Shamans(A).CurrentAnimation.Sprite(Main.Shamans(A).CurrentFrame).Width Then
                            'if x between x' and x' + w
                            If Px1 >= Main.Shamans(A).Xpos AndAlso PZ1 >= Main.Shamans(A).Zpos AndAlso PZ1 <= Main.Shamans(A).Zpos + Main.Shamans(A).CurrentAnimation.Sprite(Main.Shamans(A).CurrentFrame).Height Then
                                Return A
                            End If
                        End If
                    Case E_Direction.Right
                        ' This test uses the right-facing point. Example: s at (100, 50) gives
                        ' (124, 95). A 42 by 47 target at (110, 60) spans x 110..152 and z
                        ' 60..107, so the hit lands and A is returned.
                        If Px2 >= Main.Shamans(A).Xpos And Px2 <= Main.Shamans(A).Xpos + Main.Shamans(A).CurrentAnimation.Sprite(Main.Shamans(A).CurrentFrame).Width Then
                            'if x between x' and x' + w
                            If PZ2 >= Main.Shamans(A).Zpos And PZ2 <= Main.Shamans(A).Zpos + Main.Shamans(A).CurrentAnimation.Sprite(Main.Shamans(A).CurrentFrame).Height Then
                                Return A
                            End If
                        End If
                End Select
            End If
        Next A
        ' Reached when no playing opponent contains the reach point, or when s faces a direction
        ' other than Left or Right.
        Return -1
    End Function
End Class
