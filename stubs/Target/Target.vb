' STAND-IN: there is no HCS12 board here. This console program plays one running the serial
' monitor (../shared/MONITOR.md) on its standard input and output, for the start script and the
' tests. It holds memory, registers and status and runs no code; flash rules are not modelled.
Module Target
    ' RAM and registers at 0-$3FFF, then the sixteen 16K flash pages $30-$3F from $10000 up.
    Dim Mem(&H4FFFF) As Byte
    ' SP, PC, IY, IX and D: the order of the read registers answer and of the codes $AA-$AE.
    Dim Regs(4) As Integer
    Dim CCR As Byte = &HD0
    Dim Status As Byte
    Const PartID As Integer = &H3C2
    Dim Inp As IO.Stream = Console.OpenStandardInput()

    Sub Main()
        Dim Out As IO.Stream = Console.OpenStandardOutput()
        Dim Cmd As Integer, Answer As List(Of Byte), Err As Byte
        Dim Address As Integer, Value As Integer, I As Integer

        Do
            Cmd = Inp.ReadByte()
            If Cmd < 0 Then Exit Do
            Answer = New List(Of Byte)
            Err = &HE0
            ' Register commands, go, trace, erase and device info are refused while the user
            ' program runs; their arguments are read all the same.
            Dim Running As Boolean = Status = 1 And (Cmd >= &HA9 And Cmd <= &HB2 Or Cmd = &HB6 Or Cmd = &HB7)

            Select Case Cmd
                Case &HA1
                    Answer.Add(Mem(Map(Arg(2))))
                Case &HA2
                    Address = Arg(2)
                    Mem(Map(Address)) = Arg(1)
                Case &HA3
                    Address = Arg(2)
                    Answer.Add(Mem(Map(Address)))
                    Answer.Add(Mem(Map(Address + 1)))
                Case &HA4
                    Address = Arg(2)
                    Value = Arg(2)
                    Mem(Map(Address)) = Value \ 256
                    Mem(Map(Address + 1)) = Value Mod 256
                Case &HA7
                    Address = Arg(2)
                    For I = 0 To Arg(1)
                        Answer.Add(Mem(Map(Address + I)))
                    Next
                Case &HA8
                    Address = Arg(2)
                    For I = 0 To Arg(1)
                        Mem(Map(Address + I)) = Arg(1)
                    Next
                Case &HA9
                    If Not Running Then
                        For I = 0 To 4
                            Answer.Add(Regs(I) \ 256)
                            Answer.Add(Regs(I) Mod 256)
                        Next
                        Answer.Add(CCR)
                    End If
                Case &HAA To &HAE
                    Value = Arg(2)
                    If Not Running Then Regs(Cmd - &HAA) = Value
                Case &HAF
                    Value = Arg(1)
                    If Not Running Then CCR = Value
                Case &HB1
                    If Not Running Then Status = 1
                Case &HB2
                    If Not Running Then Status = 4
                Case &HB3
                    Status = 2
                Case &HB4
                    ' The monitor restarts and no prompt is awaited.
                    Status = 8
                    Continue Do
                Case &HB6
                    ' Every flash page to $FF except the monitor's own $F800-$FFFF.
                    If Not Running Then
                        For I = &H10000 To Map(&HF7FF)
                            Mem(I) = &HFF
                        Next
                    End If
                Case &HB7
                    If Not Running Then
                        Answer.Add(&HDC)
                        Answer.Add(PartID \ 256)
                        Answer.Add(PartID Mod 256)
                    End If
                Case Else
                    Err = &HE1
            End Select

            If Running Then Err = &HE2
            Answer.Add(Err)
            Answer.Add(Status)
            Answer.Add(&H3E)
            Out.Write(Answer.ToArray(), 0, Answer.Count)
            Out.Flush()
        Loop
    End Sub

    ' Reads a 1-byte or a 2-byte (high byte first) argument; the end of input ends the program.
    Function Arg(ByVal Count As Integer) As Integer
        Dim I As Integer, B As Integer
        Arg = 0
        For I = 1 To Count
            B = Inp.ReadByte()
            If B < 0 Then End
            Arg = Arg * 256 + B
        Next
    End Function

    ' Where a CPU address lies in Mem: $4000-$7FFF is page $3E, $C000-$FFFF page $3F, and
    ' $8000-$BFFF the page that PPAGE ($30) selects.
    Function Map(ByVal Address As Integer) As Integer
        Dim Page As Integer
        Address = Address Mod &H10000
        If Address < &H4000 Then Return Address
        If Address < &H8000 Then
            Page = &H3E
        ElseIf Address >= &HC000 Then
            Page = &H3F
        Else
            Page = Mem(&H30)
        End If
        Return &H10000 + (Page And &HF) * &H4000 + Address Mod &H4000
    End Function
End Module
