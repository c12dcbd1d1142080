''' <summary>
''' Driver for the board's serial monitor. Each member sends one monitor command over the COM
''' port, reads its data and the 3-byte prompt (error code, status, ">"), and throws when
''' anything fails, so CLI can turn the failure into an error line.
''' </summary>
Public Class SerMon
    Public Structure RegType
        Public PC As Integer
        Public SP As Integer
        Public IX As Integer
        Public IY As Integer
        Public D As Integer
        Public CCR As Byte
    End Structure

    Private Port As New IO.Ports.SerialPort

    Public Sub Init(ByVal ComPort As Integer)
        ClosePort()
        Port = New IO.Ports.SerialPort("COM" & ComPort, 115200, IO.Ports.Parity.None, 8, IO.Ports.StopBits.One)
        Port.Handshake = IO.Ports.Handshake.None
        Port.ReadTimeout = 1000
        Port.Open()

        ' Sync: $0D is no command, so the monitor answers with a prompt carrying $E1. Anything
        ' before its ">" is noise. No answer in time throws a TimeoutException.
        Port.DiscardInBuffer()
        Port.Write(New Byte() {&HD}, 0, 1)
        Do Until Port.ReadByte() = &H3E
        Loop
    End Sub

    Public Sub ClosePort()
        If Port.IsOpen Then Port.Close()
    End Sub

    Public Function ReadByte(ByVal Address As Integer) As Byte
        Return Send(New Byte() {&HA1, Hi(Address), Lo(Address)}, 1)(0)
    End Function

    Public Sub WriteByte(ByVal Address As Integer, ByVal Data As Byte)
        Send(New Byte() {&HA2, Hi(Address), Lo(Address), Data}, 0)
    End Sub

    Public Sub WriteWord(ByVal Address As Integer, ByVal Data As Integer)
        Send(New Byte() {&HA4, Hi(Address), Lo(Address), Hi(Data), Lo(Data)}, 0)
    End Sub

    ' Count is the byte count minus one, so 15 reads 16 bytes.
    Public Function ReadBlock(ByVal Address As Integer, ByVal Count As Integer) As Byte()
        Return Send(New Byte() {&HA7, Hi(Address), Lo(Address), CByte(Count)}, Count + 1)
    End Function

    ' Writes Data(0) to Data(Count).
    Public Sub WriteBlock(ByVal Address As Integer, ByVal Count As Integer, ByVal Data() As Byte)
        Dim Cmd(Count + 4) As Byte
        Cmd(0) = &HA8 : Cmd(1) = Hi(Address) : Cmd(2) = Lo(Address) : Cmd(3) = CByte(Count)
        Array.Copy(Data, 0, Cmd, 4, Count + 1)
        Send(Cmd, 0)
    End Sub

    ' The monitor answers SP, PC, IY, IX and D, high byte first, then CCR.
    Public Function ReadRegs() As RegType
        Dim Answer() As Byte = Send(New Byte() {&HA9}, 11)
        Dim Regs As RegType
        Regs.SP = Answer(0) * 256 + Answer(1)
        Regs.PC = Answer(2) * 256 + Answer(3)
        Regs.IY = Answer(4) * 256 + Answer(5)
        Regs.IX = Answer(6) * 256 + Answer(7)
        Regs.D = Answer(8) * 256 + Answer(9)
        Regs.CCR = Answer(10)
        Return Regs
    End Function

    Public Sub WriteSP(ByVal Data As Integer)
        Send(New Byte() {&HAA, Hi(Data), Lo(Data)}, 0)
    End Sub

    Public Sub WritePC(ByVal Data As Integer)
        Send(New Byte() {&HAB, Hi(Data), Lo(Data)}, 0)
    End Sub

    Public Sub WriteIY(ByVal Data As Integer)
        Send(New Byte() {&HAC, Hi(Data), Lo(Data)}, 0)
    End Sub

    Public Sub WriteIX(ByVal Data As Integer)
        Send(New Byte() {&HAD, Hi(Data), Lo(Data)}, 0)
    End Sub

    Public Sub WriteD(ByVal Data As Integer)
        Send(New Byte() {&HAE, Hi(Data), Lo(Data)}, 0)
    End Sub

    Public Sub WriteCCR(ByVal Data As Byte)
        Send(New Byte() {&HAF, Data}, 0)
    End Sub

    Public Sub Go()
        Send(New Byte() {&HB1}, 0)
    End Sub

    Public Sub Trace()
        Send(New Byte() {&HB2}, 0)
    End Sub

    Public Sub Halt()
        Send(New Byte() {&HB3}, 0)
    End Sub

    ' The monitor restarts, so no prompt is awaited; the next command discards what it sends.
    Public Sub Reset()
        Port.DiscardInBuffer()
        Port.Write(New Byte() {&HB4}, 0, 1)
    End Sub

    ' The monitor has no breakpoint command, so breakpoint 0 of the breakpoint module is set with
    ' memory writes: BKP0X = page, BKP0H:BKP0L = address, BKPCT1 = 0, then BKPCT0 = $80
    ' (enabled, dual-address mode, SWI on a match).
    Public Sub Breakpoint(ByVal Address As Integer, ByVal Page As Byte)
        WriteByte(&H2A, Page)
        WriteWord(&H2B, Address)
        WriteByte(&H29, 0)
        WriteByte(&H28, &H80)
    End Sub

    ' The erase takes seconds on a board, so its prompt gets a longer wait.
    Public Sub EraseAll()
        Send(New Byte() {&HB6}, 0, 30000)
    End Sub

    ' The monitor answers $DC, then the part ID, high byte first.
    Public Function DeviceInfo() As String
        Dim Answer() As Byte = Send(New Byte() {&HB7}, 3)
        Return "PART ID $" & Hex(Answer(1) * 256 + Answer(2)).PadLeft(4, "0")
    End Function

    ''' <summary>
    ''' Sends one command after discarding pending input, and returns the Count data bytes that
    ''' come before the prompt. A prompt without ">" or with an error code other than $E0 throws.
    ''' </summary>
    Private Function Send(ByVal Cmd() As Byte, ByVal Count As Integer, Optional ByVal Timeout As Integer = 1000) As Byte()
        Dim Answer(Count + 2) As Byte, I As Integer

        Port.DiscardInBuffer()
        Port.Write(Cmd, 0, Cmd.Length)
        Port.ReadTimeout = Timeout
        For I = 0 To Count + 2
            Try
                Answer(I) = CByte(Port.ReadByte())
            Catch ex As TimeoutException When I = 3 And Answer(2) = &H3E
                ' A refused command gets its error prompt without the data.
                Throw New Exception(ErrorName(Answer(0)))
            End Try
        Next

        If Answer(Count + 2) <> &H3E Then Throw New Exception("No prompt from the monitor")
        If Answer(Count) <> &HE0 Then Throw New Exception(ErrorName(Answer(Count)))
        ReDim Preserve Answer(Count - 1)
        Return Answer
    End Function

    Private Function ErrorName(ByVal Code As Byte) As String
        Select Case Code
            Case &HE1 : ErrorName = "Command not recognized"
            Case &HE2 : ErrorName = "Command not allowed in run mode"
            Case &HE3 : ErrorName = "SP out of range"
            Case &HE4 : ErrorName = "Invalid SP value"
            Case &HE5 : ErrorName = "Byte write to flash or EEPROM"
            Case &HE6 : ErrorName = "Flash error"
            Case &HE9 : ErrorName = "EEPROM error"
            Case Else : ErrorName = "Monitor error $" & Hex(Code)
        End Select
    End Function

    ' Addresses and 16-bit values go high byte first; a value over $FFFF overflows CByte.
    Private Function Hi(ByVal Value As Integer) As Byte
        Return CByte(Value \ 256)
    End Function

    Private Function Lo(ByVal Value As Integer) As Byte
        Return CByte(Value Mod 256)
    End Function
End Class
