Imports IrrKlang

Public Class cSoundMgr

    Dim SE As ISoundEngine

    Public Sub New()
        SE = New ISoundEngine
    End Sub

    Public Sub PlayBlastCast()
        Dim rn As Integer

        ' The value picks which numbered blastcast file to play.
        rn = ModTools.RNDI(1, 2)
        ' Plays the file once and unpaused, with the path built from the application folder.
        SE.Play2D(Application.StartupPath & "\sounds\spells\blastcast" & rn & ".wav", False, False)
    End Sub

    Public Sub PlayMeleeAtk()
        Dim rn As Integer
        rn = ModTools.RNDI(1, 5)
        SE.Play2D(Application.StartupPath & "\sounds\general\attack" & rn & ".wav", False, False)
    End Sub
End Class
