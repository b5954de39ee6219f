' Stand-in for the IrrKlang sound library (a sound device isn't here): Play2D plays nothing and
' writes the file it was asked for to standard output, one line a call.
Namespace IrrKlang

    Public Class ISoundEngine
        Public Sub Play2D(ByVal soundFileName As String, ByVal playLooped As Boolean, ByVal startPaused As Boolean)
            Console.WriteLine(soundFileName)
        End Sub
    End Class

End Namespace
