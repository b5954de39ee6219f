' Loads a level's display texture, its mask bitmap and the sky and cloud textures, draws them each
' frame and answers collision questions. RenderLevel draws the sky, then the drifting clouds, then
' the level on top. CheckGoodPath decides walkability by the colour of one mask pixel just past
' the sprite's edge. CheckSpellCollide tests a spell point against shaman boxes. LoadLevel must
' run first: RenderLevel skips drawing while lev is -1, and the mask readers need levmsk.
Imports MTV3D65

Public Class cLevelManager
    Private LevelPlayers As Integer 'nb of players for the level

    Private StartPos(3) As S_StartupPos

    Private lev As Integer = -1
    Private levmsk As Bitmap

    Public Sky1, Cloud1 As Integer
    Public Clouds(33) As S_Cloud

    Public Structure S_StartupPos
        Dim Player As cSprManager.E_Tribe
        Dim SX, SZ As Integer
    End Structure

    Public Structure S_Cloud
        Dim xPos, YPos As Single
        Dim SizeVar As Integer
    End Structure


    Public Sub LoadLevel(ByVal ls As String)
        lev = Main.TexFactory.LoadTexture(ls, "land", 1024, 768, CType(-327764, CONST_TV_COLORKEY))
        ' The mask path replaces every ".png" with "msk.png", case-sensitively, so levl1.png pairs
        ' with levl1msk.png.
        Dim lsm = Replace(ls, ".png", "msk.png")
        If Not levmsk Is Nothing Then levmsk.Dispose()
        levmsk = ModTools.SafeImageFromFile(lsm)
        Sky1 = Main.TexFactory.LoadTexture(Application.StartupPath & "\sky\DSky0-5b.PNG", "Backdrop", 128, 128)
        Cloud1 = Main.TexFactory.LoadTexture(Application.StartupPath & "\sky\cloud1.png", "cloud1", 179, 82, CType(-327764, CONST_TV_COLORKEY))
        For i = 0 To 33
            ' RNDI bounds are inclusive, so SizeVar of -20 to 40 gives cloud widths of 159 to 219.
            Clouds(i).xPos = RNDI(0, 1024)
            Clouds(i).YPos = RNDI(0, 768)
            Clouds(i).SizeVar = RNDI(-20, 40)
        Next i

    End Sub


    Public Sub RenderLevel()
        If lev = -1 Then Exit Sub
        Main.Tv2DUI.Draw_Texture(Sky1, 0.0, 0.0, 1024.0, 768.0)

        For i = 0 To 33
            Clouds(i).xPos -= 0.1
            ' Clouds drift left 0.1 per frame. Once xPos is below -220, even the widest, 219-pixel
            ' cloud ends left of the screen, so it wraps to the right edge.
            If Clouds(i).xPos < -220 Then
                Clouds(i).xPos = 1024
            End If
            Main.Tv2DUI.Draw_Texture(Cloud1, Clouds(i).xPos, Clouds(i).YPos, Clouds(i).xPos + 179 + Clouds(i).SizeVar, Clouds(i).YPos + 82 + Clouds(i).SizeVar)
        Next i

        Main.Tv2DUI.Draw_Texture(lev, 0, 0, 1024, 768)
    End Sub

    ''' <summary>
    ''' The probe box is inset 16 pixels from each side and starts 36 pixels below the top. For
    ''' example, pX 262 with a 64-wide sprite gives MPX2 310, so moving Right probes x 313, three
    ''' pixels past the edge.
    ''' </summary>
    Public Function CheckGoodPath(ByVal pX As Integer, ByVal pZ As Integer, ByVal s As cSprManager.S_Sprite, ByVal direction As cSprManager.E_Direction) As Boolean

        Dim MPX As Integer = pX + 16
        Dim MPZ As Integer = pZ + 36
        Dim MPX2 As Integer = pX + (s.Width - 16)
        Dim MPZ2 As Integer = pZ + s.Height

        Dim c As Color

        ' Down and Up both probe at the right inset edge and near the bottom row, so walking up is
        ' judged at the feet.
        If direction = cSprManager.E_Direction.Down Then
            c = GetMskPixel(MPX2, MPZ2 + 3)
        End If
        If direction = cSprManager.E_Direction.Left Then
            c = GetMskPixel(MPX - 3, MPZ2)
        End If
        If direction = cSprManager.E_Direction.Right Then
            c = GetMskPixel(MPX2 + 3, MPZ2)
        End If
        If direction = cSprManager.E_Direction.Up Then
            c = GetMskPixel(MPX2, MPZ2 - 3)
        End If

        If direction = cSprManager.E_Direction.UpLeft Then
            c = GetMskPixel(MPX - 3, MPZ - 3)
        End If

        If direction = cSprManager.E_Direction.DownLeft Then
            c = GetMskPixel(MPX - 3, MPZ2 + 3)
        End If

        If direction = cSprManager.E_Direction.DownRight Then
            c = GetMskPixel(MPX2 + 3, MPZ2 + 3)
        End If

        If direction = cSprManager.E_Direction.UpRight Then
            c = GetMskPixel(MPX2 + 3, MPZ - 3)
        End If

        ' Only a mask pixel with almost no red or blue and strong green counts as walkable. A
        ' direction matched by no test leaves c at its default, which fails this test.
        If c.R < 5 And c.G > 150 And c.B < 11 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Returns the index of the first shaman, among the first NumPlayers and skipping the spell
    ''' owner's tribe, whose current-frame box strictly contains the spell point, or -1. Only Left
    ''' and Right spells are tested; a Left spell uses XPos plus the sprite width as its leading
    ''' edge.
    ''' </summary>
    Public Function CheckSpellCollide(ByVal sp As cSpell, ByVal s As cSprManager.S_Sprite) As Integer

        For f As Integer = 0 To Main.NumPlayers - 1
            Select Case sp.Direction

                Case cSprManager.E_Direction.Left
                    If Not sp.Owner = Main.Shamans(f).ShaTribe Then
                        If ((sp.XPos + s.Width) > Main.Shamans(f).Xpos) And _
                            ((sp.XPos + s.Width) < Main.Shamans(f).Xpos + Main.Shamans(f).CurrentAnimation.Sprite(Main.Shamans(f).CurrentFrame).Width) Then

                            If sp.ZPos > Main.Shamans(f).Zpos And sp.ZPos < Main.Shamans(f).Zpos + Main.Shamans(f).CurrentAnimation.Sprite(Main.Shamans(f).CurrentFrame).Height Then
                                Return f
                            End If
                        End If
                    End If
                Case cSprManager.E_Direction.Right
                    If Not sp.Owner = Main.Shamans(f).ShaTribe Then

                        If (sp.XPos < (Main.Shamans(f).Xpos + Main.Shamans(f).CurrentAnimation.Sprite(Main.Shamans(f).CurrentFrame).Width)) And _
                            (sp.XPos > Main.Shamans(f).Xpos) Then
                            If sp.ZPos > Main.Shamans(f).Zpos And sp.ZPos < Main.Shamans(f).Zpos + Main.Shamans(f).CurrentAnimation.Sprite(Main.Shamans(f).CurrentFrame).Height Then
                                Return f
                            End If
                        End If
                    End If
            End Select
        Next

        Return -1
    End Function

    Public Function GetMskPixel(ByVal x As Integer, ByVal z As Integer) As Color
        ' GetPixel throws when x or z falls outside the mask bitmap, which the 3-pixel probes can
        ' reach near the map edges.
        Return levmsk.GetPixel(x, z)
    End Function

End Class
