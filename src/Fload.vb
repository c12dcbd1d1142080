''' <summary>
''' The S-record flash loader window behind FLOAD. It shows the load's progress and writes
''' through the SerMon of Own's CLI, the one CON opened. The four loaders differ only in the
''' address form (linear or banked S2) and in moving the interrupt vectors for the monitor (;M).
''' </summary>
Public Class Fload
    Inherits Form
    Private Own As Bug12
    Private lblStatus As New Label
    Private pbLoad As New ProgressBar

    Public Sub New(ByVal Owner As Bug12)
        Own = Owner
        Text = "Fload"
        ClientSize = New Size(320, 60)
        lblStatus.Dock = DockStyle.Top
        pbLoad.Dock = DockStyle.Bottom
        Controls.Add(lblStatus)
        Controls.Add(pbLoad)
    End Sub

    Public Function FloadS2(ByVal FileName As String) As String
        Return LoadFile(FileName, False, False)
    End Function

    Public Function FloadS2B(ByVal FileName As String) As String
        Return LoadFile(FileName, True, False)
    End Function

    Public Function FloadS2M(ByVal FileName As String) As String
        Return LoadFile(FileName, False, True)
    End Function

    Public Function FloadS2BM(ByVal FileName As String) As String
        Return LoadFile(FileName, True, True)
    End Function

    ''' <summary>
    ''' Writes the data of each S1 and S2 record; other record types are skipped. Linear S2
    ''' addresses are page = address \ $4000 seen at $8000 + address Mod $4000; banked ones carry
    ''' the page in bits 16-23. Only data in the window $8000-$BFFF sets PPAGE ($30) first. With
    ''' Monitor, data for the vectors $FF80-$FFFF (page $3F) goes $800 lower, where the monitor
    ''' takes them from. A line that is no S-record or fails its checksum stops the load.
    ''' </summary>
    Private Function LoadFile(ByVal FileName As String, ByVal Banked As Boolean, ByVal Monitor As Boolean) As String
        Dim Lines() As String = IO.File.ReadAllLines(FileName)
        Dim Rec() As Byte, strLine As String
        Dim I As Integer, J As Integer, Sum As Integer, AddrLen As Integer, Address As Integer
        Dim Page As Integer, LastPage As Integer = -1, Total As Integer
        Dim SerMonInt As SerMon = Own.CLIInt.SerMonInt

        pbLoad.Maximum = Lines.Length
        For I = 0 To Lines.Length - 1
            strLine = Trim(Lines(I))
            pbLoad.Value = I + 1
            lblStatus.Text = "Line " & (I + 1) & " of " & Lines.Length
            lblStatus.Refresh()
            If strLine = "" Then Continue For

            ' Rec holds the bytes after the type: count, address, data and checksum.
            If Not strLine Like "S#*" Or Len(strLine) Mod 2 = 1 Or Len(strLine) < 4 Then Return "Line " & (I + 1) & ": not an S-record"
            ReDim Rec(Len(strLine) \ 2 - 2)
            Sum = 0
            For J = 0 To Rec.Length - 1
                If Not Mid(strLine, J * 2 + 3, 2) Like "[0-9A-Fa-f][0-9A-Fa-f]" Then Return "Line " & (I + 1) & ": not an S-record"
                Rec(J) = CByte(VelreLinMath.HexToInt(Mid(strLine, J * 2 + 3, 2)))
                Sum += Rec(J)
            Next
            If Rec(0) <> Rec.Length - 1 Then Return "Line " & (I + 1) & ": not an S-record"
            If Sum Mod 256 <> 255 Then Return "Line " & (I + 1) & ": checksum error"

            AddrLen = Val(Mid(strLine, 2, 1)) + 1
            If AddrLen <> 2 And AddrLen <> 3 Or Rec(0) <= AddrLen + 1 Then Continue For
            Address = 0
            For J = 1 To AddrLen
                Address = Address * 256 + Rec(J)
            Next

            ' Page -1 is a plain CPU address, written as it is.
            Page = -1
            If AddrLen = 3 And Not Banked Then
                Page = Address \ &H4000
                Address = &H8000 + Address Mod &H4000
            ElseIf AddrLen = 3 Then
                Page = Address \ &H10000
                Address = Address Mod &H10000
            End If
            If Address < &H8000 Or Address > &HBFFF Then Page = -1

            If Monitor And (Address >= &HFF80 Or (Page = &H3F And Address >= &HBF80)) Then Address -= &H800

            If Page <> -1 And Page <> LastPage Then
                SerMonInt.WriteByte(&H30, CByte(Page))
                LastPage = Page
            End If
            ' Data starts after the count and the address; the last byte is the checksum.
            SerMonInt.WriteBlock(Address, Rec(0) - AddrLen - 2, Rec.Skip(AddrLen + 1).ToArray())
            Total += Rec(0) - AddrLen - 1
        Next

        Return Total & " bytes written"
    End Function
End Class
