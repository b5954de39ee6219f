''' <summary>
''' Rebuilds framed messages from a stream of text chunks, where each frame is an 8-character
''' length, an 8-character ID and then that many body characters. The buffer and any header fields
''' already read persist between calls, so frames split across chunks or packed several to a chunk
''' both come out whole. Each complete frame raises messageReceived.
''' </summary>
Public Class cMessageHandler

    Private msgLength As Integer
    Private msgID As Integer
    Private msgText As String

    Public Sub New()
        ' -1 marks a header field that has not been read yet.
        msgLength = -1
        msgID = -1
    End Sub

    Public Event messageReceived(ByRef msg As cMessage)

    Public Sub addReceivedData(ByVal sMsg As String)
        Dim msg As cMessage

        msgText = msgText & sMsg

        While True
            If msgLength = -1 Then
                If Len(msgText) >= 8 Then
                    ' The eight characters are converted implicitly to Integer, for example
                    ' "00000003" becomes 3.
                    msgLength = Mid(msgText, 1, 8)
                    msgText = Mid(msgText, 9)
                Else
                    Return
                End If
            ElseIf msgID = -1 Then
                If Len(msgText) >= 8 Then
                    msgID = Mid(msgText, 1, 8)
                    msgText = Mid(msgText, 9)
                Else
                    Return
                End If
            Else
                ' For example, "00000003" followed by "00000002" and "abc" yields ID 2 with body
                ' "abc", and the loop then continues with any text left over.
                If Len(msgText) >= msgLength Then
                    msg = New cMessage(msgID, Mid(msgText, 1, msgLength))
                    msgText = Mid(msgText, msgLength + 1)
                    msgLength = -1
                    msgID = -1

                    RaiseEvent messageReceived(msg)
                Else
                    Return
                End If
            End If
        End While
    End Sub
End Class
