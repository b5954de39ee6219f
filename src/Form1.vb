' Activated and Deactivate set and clear InpMgr.FormHasFocus, and closing sets EscB. Shown makes
' the form visible, pumps pending messages, runs Initialize and then ends the process. iResize is
' a separate bitmap helper.
Imports MTV3D65
Imports System.Drawing.Drawing2D
Public Class Form1

    Private Sub Form1_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        InpMgr.FormHasFocus = True
    End Sub

    Private Sub Form1_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Deactivate
        InpMgr.FormHasFocus = False
    End Sub

    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        EscB = True
    End Sub

    Private Sub Form1_Shown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        Me.Visible = True

        Application.DoEvents()
        Initialize()
        ' Initialize returns once the window has closed. That close happened inside MainLoop's
        ' DoEvents, which Mono's own message loop never sees, so the program ends here.
        End
    End Sub
    ''' <summary>
    ''' Returns a new bitmap of the given size filled with backColor, with the original centred
    ''' horizontally and aligned to the bottom edge. For example, a 40x30 image on a 100x100 canvas
    ''' lands at (30, 70); a larger image gets negative offsets and is clipped.
    ''' </summary>
    Public Function iResize(ByVal original As Bitmap, ByVal size As Size, ByVal backColor As Color) As Bitmap
        Dim _result As New Bitmap(size.Width, size.Height)

        Using g As Graphics = Graphics.FromImage(_result), b As New SolidBrush(backColor)
            g.FillRectangle(b, New Rectangle(Point.Empty, _result.Size))
            g.DrawImage(original, New Point(CInt(size.Width / 2 - original.Width / 2), (size.Height - original.Height)))
        End Using

        Return _result
    End Function
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub

End Class
