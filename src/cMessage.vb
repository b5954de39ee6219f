Public Class cMessage

    Private myID As MESSAGES

    Public ReadOnly Property ID() As MESSAGES
        Get
            Return myID
        End Get
    End Property

    Private myData As String

    Public Enum MESSAGES
        ' Chat message 1
        M_ChatMessage = 50
        ' Tell the new client what it is (ID)
        M_InitData = 100
        ' Move Event
        M_MoveEvent = 110
        ' Meelee Event
        M_MeeleeEvent = 120
        ' The client sends a message requesting the creation of a spell
        M_SpellCreated = 130
        ' The client has been hit by a spell
        M_InflictDmg = 200

        ' Sent to the clients at regular intervals
        M_Ping = 2000
        ' Sent after the client receives a M_Ping
        M_PingReply = 2001

    End Enum

    Public Function getInt() As Integer
        Dim i As Integer

        i = Val(Mid(myData, 1, 8))
        myData = Mid(myData, 9)

        Return i
    End Function

    Public Function getString() As String
        Dim l As Integer
        l = getInt()

        Dim s As String
        s = Mid(myData, 1, l)
        myData = Mid(myData, l + 1)

        Return s
    End Function

    Public Sub addInt(ByVal iVal As Integer)
        myData = myData & convInt2StringNew(iVal)
    End Sub

    Public Sub addString(ByVal iStr As String)
        addInt(Len(iStr))
        myData = myData & iStr
    End Sub

    Public Sub addBoolean(ByVal bVal As Boolean)
        Dim bStr As String

        If bVal = True Then bStr = "y" Else bStr = "n"

        myData = myData & bStr
    End Sub

    Public Function getBoolean() As Boolean
        Dim bstr As String = Mid(myData, 1, 1)

        myData = Mid(myData, 2)

        If bstr = "y" Then Return True Else Return False
    End Function

    Public Function buildMessage() As String
        Return convInt2StringNew(Len(Me.myData)) & convInt2StringNew(Me.myID) & Me.myData
    End Function

    Private Function convInt2StringNew(ByVal iVal As Integer) As String
        ' Converts the integer into an 8-byte string
        Dim tStr As String
        tStr = Replace(Str(iVal), " ", "")
        While Len(tStr) < 8
            tStr = " " & tStr
        End While

        Return (tStr)
    End Function

    Public Sub New(ByVal msgID As MESSAGES, Optional ByVal msgString As String = "")
        myID = msgID
        myData = msgString
    End Sub

End Class
