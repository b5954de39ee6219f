''' <summary>
''' This class declares no members and has no behaviour.
''' </summary>
Public Class cGameLobby

End Class
