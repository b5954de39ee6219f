''' <summary>
''' Keeps the spell projectiles in flight in a growable array, where a slot holding Nothing is free,
''' and moves and draws them each frame. CreateSpell takes a slot from GetFree, copies position,
''' tribe and facing from the casting shaman, and subtracts that shaman's mana. RenderSpells walks
''' the slots and calls UpdateSpells for each one before advancing its animation and drawing it.
''' UpdateSpells reports hits to the client and frees slots through DestroySpell, so GetFree can
''' reuse them later. SelectMySpell only records the chosen type and its mana figure; it does not
''' cast anything.
''' </summary>
Public Class cSpellMgr

    ''' <summary>
    ''' Valid indices run from 0 to Spellcount inclusive. The array starts with a single slot and
    ''' grows only in GetFree.
    ''' </summary>
    Dim Spell(0) As cSpell
    Dim Spellcount As Integer = 0

    Public SelectedSpell As cSprManager.E_SpriteType = _
    cSprManager.E_SpriteType.Spell_Blast
    ''' <summary>
    ''' Set by SelectMySpell to 20 for a blast or 133 for lightning.
    ''' </summary>
    Public SelectedSpellMana As Integer
    ''' <summary>
    ''' A single accumulator shared by all spells: every live spell adds to it each pass, and
    ''' whichever spell pushes it past 10 is the one whose frame advances.
    ''' </summary>
    Dim FrameElapsed As Single

    Public Sub SelectMySpell(ByVal sp As cSprManager.E_SpriteType)
        SelectedSpell = sp
        Select Case sp
            Case cSprManager.E_SpriteType.Spell_Blast
                SelectedSpellMana = 20
            Case cSprManager.E_SpriteType.Spell_Lightning
                SelectedSpellMana = 133
            ' Any other type changes SelectedSpell but keeps the previous mana figure.
            Case Else
        End Select
    End Sub

    Public Sub CreateSpell(ByVal sType As cSprManager.E_SpriteType, _
    ByVal SrcSha As Integer)
        ' GetFree has already placed a new cSpell in the slot, so its fields can be set straight
        ' away.
        Dim newSpell As Integer = GetFree()
        Spell(newSpell).SpellType = sType
        Spell(newSpell).XPos = Main.Shamans(SrcSha).Xpos
        Spell(newSpell).ZPos = Main.Shamans(SrcSha).Zpos + 14
        Spell(newSpell).Owner = Main.Shamans(SrcSha).ShaTribe
        Spell(newSpell).Direction = Main.Shamans(SrcSha).CurrentDirection
        Select Case sType
            Case cSprManager.E_SpriteType.Spell_Blast
                Spell(newSpell).RelativeSpeed = 0.94
                Spell(newSpell).BaseDmg = 34
                ' The cost is subtracted as is; this method does not compare it with the shaman's
                ' remaining mana.
                Main.Shamans(SrcSha).Mana -= 70
            Case cSprManager.E_SpriteType.Spell_Lightning
                Spell(newSpell).RelativeSpeed = 0.41
                Spell(newSpell).BaseDmg = 124
                Main.Shamans(SrcSha).Mana -= 130
            ' Other types get a slot whose speed and damage are left as cSpell defaults, and no
            ' mana is taken.
            Case Else
        End Select
    End Sub

    Public Sub RenderSpells()
        Dim Spri As cSprManager.S_Sprite

        ' The loop is inclusive because Spellcount is the array's upper bound.
        For i As Integer = 0 To Spellcount
            If Not Spell(i) Is Nothing Then

                UpdateSpells(i)

                ' Checked again because UpdateSpells may have destroyed the spell.
                If Not Spell(i) Is Nothing Then
                    ' For example, an elapsed time of 16 adds 0.2 × 16 × 0.6 = 1.92, so it takes
                    ' six such additions to pass 10.
                    FrameElapsed += 0.2 * _
                    (Main.Engie.AccurateTimeElapsed * _
                    0.6)
                    If FrameElapsed > 10 Then
                        FrameElapsed = 0
                        Spell(i).CurrentFrame += 1
                    End If
                    ' The blast sprite's AnimSize sets the wrap for every spell type. Because the
                    ' test is >, the frame may equal AnimSize for one draw before it resets.
                    If Spell(i).CurrentFrame > _
                    Main.SpriteMgr.SpellBlastSprites.AnimSize Then _
                    Spell(i).CurrentFrame = 0

                    Spri = Main.SpriteMgr.GetSprite( _
                    cSprManager.E_Tribe.Any, _
                    Spell(i).Direction, _
                    Spell(i).CurrentFrame, _
                    Spell(i).SpellType)

                    ' For the three left-facing directions the two x coordinates are swapped, so
                    ' the image is laid out from right to left.
                    If Spell(i).Direction = _
                    cSprManager.E_Direction.UpLeft _
                    Or Spell(i).Direction = _
                    cSprManager.E_Direction.Left _
                    Or Spell(i).Direction = _
                    cSprManager.E_Direction.DownLeft Then
                        Main.Tv2DUI.Draw_Texture( _
                        Spri.ImgRef, _
                        Spell(i).XPos + Spri.Width, _
                        Spell(i).ZPos, _
                        Spell(i).XPos, _
                        Spell(i).ZPos + Spri.Height)

                    Else
                        Main.Tv2DUI.Draw_Texture( _
                        Spri.ImgRef, _
                        Spell(i).XPos, _
                        Spell(i).ZPos, _
                        Spell(i).XPos + Spri.Width, _
                        Spell(i).ZPos + Spri.Height)
                    End If


                End If
            End If

        Next i


    End Sub


    ''' <summary>
    ''' A spell moves only while CheckSpellCollide returns -1. Each step is RelativeSpeed × elapsed
    ''' × 0.2; for example, a blast (0.94) with an elapsed time of 16 moves about 3.0 units.
    ''' Diagonal directions apply that full step to both axes.
    ''' </summary>
    Private Sub UpdateSpells(ByVal i As Integer)
        Dim Spri As cSprManager.S_Sprite
        Dim X As Integer
        If Spell(i) Is Nothing Then Exit Sub
        Spri = Main.SpriteMgr.GetSprite( _
        cSprManager.E_Tribe.Any, _
        Spell(i).Direction, _
        Spell(i).CurrentFrame, _
        Spell(i).SpellType)

        Select Case Spell(i).Direction

            Case cSprManager.E_Direction.Down
                If Main.MapMgr.CheckSpellCollide(Spell(i), Spri) = -1 Then
                    Spell(i).ZPos += Spell(i).RelativeSpeed * _
                    (Main.Engie.AccurateTimeElapsed * _
                    0.2)
                End If

            Case cSprManager.E_Direction.Left
                If Main.MapMgr.CheckSpellCollide(Spell(i), Spri) = -1 Then
                    Spell(i).XPos -= Spell(i).RelativeSpeed * _
                    (Main.Engie.AccurateTimeElapsed * _
                    0.2)
                End If

            Case cSprManager.E_Direction.Right
                If Main.MapMgr.CheckSpellCollide(Spell(i), Spri) = -1 Then
                    Spell(i).XPos += Spell(i).RelativeSpeed * _
                    (Main.Engie.AccurateTimeElapsed * _
                    0.2)
                End If

            Case cSprManager.E_Direction.Up
                If Main.MapMgr.CheckSpellCollide(Spell(i), Spri) = -1 Then
                    Spell(i).ZPos -= Spell(i).RelativeSpeed * _
                    (Main.Engie.AccurateTimeElapsed * _
                    0.2)
                End If

            Case cSprManager.E_Direction.DownLeft
                If Main.MapMgr.CheckSpellCollide(Spell(i), Spri) = -1 Then
                    Spell(i).XPos -= Spell(i).RelativeSpeed * _
                    (Main.Engie.AccurateTimeElapsed * _
                    0.2)
                    Spell(i).ZPos += Spell(i).RelativeSpeed * _
                    (Main.Engie.AccurateTimeElapsed * _
                    0.2)
                End If

            Case cSprManager.E_Direction.DownRight
                If Main.MapMgr.CheckSpellCollide(Spell(i), Spri) = -1 Then
                    Spell(i).ZPos += Spell(i).RelativeSpeed * _
                    (Main.Engie.AccurateTimeElapsed * _
                    0.2)
                    Spell(i).XPos += Spell(i).RelativeSpeed * _
                    (Main.Engie.AccurateTimeElapsed * _
                    0.2)
                End If

            Case cSprManager.E_Direction.UpLeft
                If Main.MapMgr.CheckSpellCollide(Spell(i), Spri) = -1 Then
                    Spell(i).ZPos -= Spell(i).RelativeSpeed * _
                    (Main.Engie.AccurateTimeElapsed * _
                    0.2)
                    Spell(i).XPos -= Spell(i).RelativeSpeed * _
                    (Main.Engie.AccurateTimeElapsed * _
                    0.2)
                End If

            Case cSprManager.E_Direction.UpRight
                If Main.MapMgr.CheckSpellCollide(Spell(i), Spri) = -1 Then
                    Spell(i).ZPos -= Spell(i).RelativeSpeed * _
                    (Main.Engie.AccurateTimeElapsed * _
                    0.2)
                    Spell(i).XPos += Spell(i).RelativeSpeed * _
                    (Main.Engie.AccurateTimeElapsed * _
                    0.2)
                End If

        End Select

        ' Collision is tested again after the move; any value other than -1 is treated as the
        ' index of what was hit.
        X = Main.MapMgr.CheckSpellCollide(Spell(i), Spri)

        ' Hits on the local shaman are ignored. RNDI receives BaseDmg and BaseDmg + 13 as its
        ' bounds, which is 34 and 47 for a blast.
        If X <> -1 AndAlso X <> Main.MyShaman Then
            'hit something
            Main.MyClient.Inflict_Damage(X, RNDI(Spell(i).BaseDmg, _
            Spell(i).BaseDmg + 13))
            DestroySpell(i)
        End If

        ' The Nothing check is needed because a hit may already have freed the slot. The
        ' horizontal limits are 0 to 1024.
        If Not Spell(i) Is Nothing AndAlso _
        (Spell(i).XPos > 1024 Or Spell(i).XPos < 0) Then
            DestroySpell(i)

        End If

        ' The vertical limits are 0 to 768.
        If Not Spell(i) Is Nothing AndAlso _
        (Spell(i).ZPos > 768 Or Spell(i).ZPos < 0) Then
            DestroySpell(i)
        End If


    End Sub


    ''' <summary>
    ''' The caller must pass an occupied slot. Setting the slot to Nothing marks it free for
    ''' GetFree; the array itself never shrinks.
    ''' </summary>
    Public Sub DestroySpell(ByVal i As Integer)
        Spell(i).SpellType = -1
        Spell(i).RelativeSpeed = 0
        Spell(i).XPos = -1
        Spell(i).ZPos = -1
        Spell(i).BaseDmg = 0

        Spell(i) = Nothing

    End Sub

    Private Function GetFree() As Integer
        'find the first free slot in the spell array
        For i As Integer = 0 To Spellcount
            ' The first empty slot is reused. For example, if slots 0 to 2 are in use and slot 1
            ' has been destroyed, the next spell goes into slot 1.
            If Spell(i) Is Nothing Then
                Spell(i) = New cSpell
                Return i
            End If
        Next i

        ' Only when no slot is free does the array grow, by exactly one, with ReDim Preserve
        ' keeping the existing spells.
        Spellcount += 1
        ReDim Preserve Spell(Spellcount)
        Spell(Spellcount) = New cSpell
        Return Spellcount

    End Function


End Class
