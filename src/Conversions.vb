''' <summary>
''' Packs an Integer into four characters, lowest byte first, and reads such four-character groups
''' back, removing them from the front of the string.
''' </summary>
Public Module Conversions
    Public Function convString2Int(ByRef stVal As String) As Integer
        Dim R As Integer

        ' Little-endian decode: for example, characters with codes 2, 1, 0, 0 give 2 + 1*256 =
        ' 258.
        R = Asc(Mid(stVal, 1, 1)) + Asc(Mid(stVal, 2, 1)) * 256 + Asc(Mid(stVal, 3, 1)) * 65536 + (Asc(Mid(stVal, 4, 1)) << 24)
        ' The caller's string loses the four characters read, so repeated calls walk through a
        ' packed sequence.
        stVal = Mid(stVal, 5)

        Return R
    End Function

    Public Function convInt2String(ByRef Value As Integer) As String
        Dim Byte1 As Byte
        Dim Byte2 As Byte
        Dim Byte3 As Byte
        Dim Byte4 As Byte
        ' Inverse of convString2Int: 258 yields bytes 2, 1, 0, 0 in that order.
        Byte4 = ((Value >> 24) And &HFF)
        Byte3 = ((Value And 16711680) / 65536)
        Byte2 = ((Value And 65280) / 256)
        Byte1 = (Value And &HFF)
        convInt2String = Chr(Byte1) & Chr(Byte2) & Chr(Byte3) & Chr(Byte4)
    End Function
End Module
