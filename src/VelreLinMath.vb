''' <summary>
''' Number helpers for CLI: hex parameters and the CCR bits that RegisterDisplay prints.
''' </summary>
Public Module VelreLinMath
    ' A missing parameter ("") counts as 0, which MemoryDisplay takes as "no end address".
    Public Function HexToInt(ByVal strHex As String) As Integer
        If strHex = "" Then Return 0
        Return Convert.ToInt32(strHex, 16)
    End Function

    ' 1 when the bit is set in Value, else 0.
    Public Function BitSet(ByVal Value As Integer, ByVal Bit As Integer) As Integer
        Return (Value >> Bit) And 1
    End Function
End Module
