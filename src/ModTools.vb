Module ModTools

    ''' <summary>
    ''' Inclusive on both ends: RNDI(0, 1024) gives 0..1024.
    ''' </summary>
    Function RNDI(ByVal LVal As Integer, ByVal HVal As Integer) As Integer
        Return CInt(Int((HVal - LVal + 1) * Rnd() + LVal))
    End Function

    Public Function SafeImageFromFile(ByVal path As String) As System.Drawing.Image
        ' Opens read-only; a missing path throws FileNotFoundException.
        ' The copy keeps no tie to the stream, which closes on return.
        Using fs As New IO.FileStream(path, IO.FileMode.Open, IO.FileAccess.Read), img As System.Drawing.Image = System.Drawing.Image.FromStream(fs)
            Return New System.Drawing.Bitmap(img)
        End Using
    End Function

End Module
