''' <summary>
''' Appends each message as a line to the traffic box, then scrolls the box to its end.
''' </summary>
Public Class frmDebugger

    Private Sub frmDebugger_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub
    Public Sub AddLog(ByVal msg As String)
        t_NetTraffic.AppendText(msg & vbCrLf)
        t_NetTraffic.SelectionStart = t_NetTraffic.Text.Length
        t_NetTraffic.ScrollToCaret()

    End Sub
End Class
