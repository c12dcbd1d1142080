''' <summary>
''' Turns one typed command line into a text reply for a serial target monitor. Command parses the
''' line, picks a case on the command word and calls a private helper. Each helper calls the one
''' SerMon object in SerMonInt and turns any exception into a line of text, so many helpers return
''' empty text on success. CON hands a port number to SerMonInt.Init, DISCON and TERM close the
''' port, and every other target command goes through that same object. Some commands also use the
''' desktop: a progress window during long reads and the bulk erase, file dialogs and Fload forms
''' for flash loading, and the active form's opacity.
''' </summary>
Public Class CLI
    ''' <summary>
    ''' Created along with each CLI instance; CON calls its Init, DISCON and TERM call ClosePort,
    ''' and every target read and write below goes through it.
    ''' </summary>
    Public SerMonInt As New SerMon
    Public LastCommandValid As Boolean
    ''' <summary>
    ''' Set by CON whenever the port number converts, even when Connect reports a connection error,
    ''' because Connect turns Init failures into text instead of throwing.
    ''' </summary>
    Public ComPort As Integer
    ''' <summary>
    ''' Main window given to New; the FLOAD helpers repaint it and pass it to each Fload form they
    ''' create.
    ''' </summary>
    Public Own As Bug12

    Public Sub New(ByVal Owner As Bug12)
        Own = Owner
    End Sub
    ''' <summary>
    ''' Matches on Prsr.Command after trimming. Numeric parameters are parsed as hex by
    ''' VelreLinMath.HexToInt, except for CON and OP, which use Int.
    ''' </summary>
    Public Function Command(ByVal strCmd As String) As String
        Dim Prsr As Parser
        Dim strtemp As String
        strCmd = Trim(strCmd)
        Prsr = New Parser(strCmd)

        ' A command word that matches no Case gets "Invalid Command". Every other branch sets
        ' strtemp, except EXIT, which never returns.
        Select Case Prsr.Command

            ' PP is kept at memory address 48 (&H30), the same address RegisterDisplay reads and
            ' RM PP writes. Because this path goes through MemoryModify, a value over 255 comes
            ' back as CByte's overflow message rather than DATA OUT OF RANGE.
            Case "PP"
                If Prsr.ParamCount = 1 Then
                    strtemp = MemoryModify(48, VelreLinMath.HexToInt(Prsr.Param(1)))
                    ' The register line is appended after the write's text, which is empty when
                    ' the write succeeds.
                    strtemp += RegisterDisplay()
                Else : strtemp = "Wrong Number of Parameters" & vbCrLf
                End If

            ' End stops the whole process at once; no reply is returned and the port is not closed
            ' here.
            Case "EXIT"
                End

            Case "MD"
                ' MemoryDisplay treats an end address of 0 as a request for just the row that
                ' holds the start.
                If (Prsr.ParamCount = 1 Or Prsr.ParamCount = 2) Then
                    strtemp = MemoryDisplay(VelreLinMath.HexToInt(Prsr.Param(1)), VelreLinMath.HexToInt(Prsr.Param(2)))
                Else
                    strtemp = "Wrong Number of Parameters" & vbCrLf
                End If

            Case "MDW"
                If (Prsr.ParamCount = 1 Or Prsr.ParamCount = 2) Then
                    strtemp = MemoryDisplayWord(VelreLinMath.HexToInt(Prsr.Param(1)), VelreLinMath.HexToInt(Prsr.Param(2)))
                Else
                    strtemp = "Wrong Number of Parameters" & vbCrLf
                End If

            Case "CON"
                ' Zero or one parameter is accepted. Connect reports Init failures as text, so
                ' this Catch only sees failures in reading or converting Param(1); a non-numeric
                ' port therefore gets the parameter-count message.
                If Prsr.ParamCount <= 1 Then
                    Try
                        strtemp = Connect(Int(Prsr.Param(1)))
                        ComPort = Int(Prsr.Param(1))
                    Catch
                        strtemp = "Wrong Number of Parameters" & vbCrLf
                    End Try
                Else
                    strtemp = "Wrong Number of Parameters" & vbCrLf
                End If

            Case "OP"
                ' OP with no parameter calls Opacity(0). That value is outside the 30 to 100
                ' range, so the opacity is only reported, not changed. More than one parameter is
                ' rejected.
                If Prsr.ParamCount = 1 Then strtemp = Opacity(Int(Prsr.Param(1))) Else If Prsr.ParamCount < 1 Then strtemp = Opacity(0) Else strtemp = "Wrong Number of Parameters" & vbCrLf



            Case "MM"

                ' Address and byte are both hex; the reply is empty when the write succeeds.
                If Prsr.ParamCount = 2 Then
                    strtemp = MemoryModify(VelreLinMath.HexToInt(Prsr.Param(1)), VelreLinMath.HexToInt(Prsr.Param(2)))
                Else : strtemp = "Wrong Number of Parameters" & vbCrLf
                End If

            Case "MMW"

                If Prsr.ParamCount = 2 Then
                    strtemp = MemoryModifyWord(VelreLinMath.HexToInt(Prsr.Param(1)), VelreLinMath.HexToInt(Prsr.Param(2)))
                Else : strtemp = "Wrong Number of Parameters" & vbCrLf
                End If

            Case "BR"
                If Prsr.ParamCount = 2 Then
                    ' The page is narrowed with CByte here, outside any Try. A page above FF makes
                    ' CByte throw, and that exception leaves Command instead of becoming reply
                    ' text.
                    strtemp = SetBR(VelreLinMath.HexToInt(Prsr.Param(1)), CByte(VelreLinMath.HexToInt(Prsr.Param(2))))
                Else : strtemp = "Wrong Number of Parameters" & vbCrLf
                End If

            Case "BF"
                If Prsr.ParamCount = 3 Then
                    ' Parameters are start, end and fill value, all hex. BlockFill writes nothing
                    ' unless the start is strictly below the end.
                    strtemp = BlockFill(VelreLinMath.HexToInt(Prsr.Param(1)), VelreLinMath.HexToInt(Prsr.Param(2)), VelreLinMath.HexToInt(Prsr.Param(3)))
                Else : strtemp = "Wrong Number of Parameters" & vbCrLf
                End If

            Case "BFW"
                If Prsr.ParamCount = 3 Then
                    strtemp = BlockFillWord(VelreLinMath.HexToInt(Prsr.Param(1)), VelreLinMath.HexToInt(Prsr.Param(2)), VelreLinMath.HexToInt(Prsr.Param(3)))
                Else : strtemp = "Wrong Number of Parameters" & vbCrLf
                End If

            Case "HELP"
                strtemp = Help()

            Case "RD"
                strtemp = RegisterDisplay()

            Case "RM"
                If Prsr.ParamCount = 2 Then
                    ' The register name is passed as typed. RegisterModify writes nothing for a
                    ' name it has no Case for and returns empty text.
                    strtemp = RegisterModify(Prsr.Param(1), VelreLinMath.HexToInt(Prsr.Param(2)))
                Else : strtemp = "Wrong Number of Parameters" & vbCrLf
                End If

            Case "PC"
                If Prsr.ParamCount = 1 Then
                    ' Param(0) is passed as the register name, so it has to equal one of the Case
                    ' labels in RegisterModify. The same holds for SP, D, X, Y and CCR below.
                    strtemp = RegisterModify(Prsr.Param(0), VelreLinMath.HexToInt(Prsr.Param(1)))
                    strtemp += RegisterDisplay()
                Else : strtemp = "Wrong Number of Parameters" & vbCrLf
                End If
            Case "SP"
                If Prsr.ParamCount = 1 Then
                    strtemp = RegisterModify(Prsr.Param(0), VelreLinMath.HexToInt(Prsr.Param(1)))
                    strtemp += RegisterDisplay()
                Else : strtemp = "Wrong Number of Parameters" & vbCrLf
                End If

            Case "D"
                If Prsr.ParamCount = 1 Then
                    strtemp = RegisterModify(Prsr.Param(0), VelreLinMath.HexToInt(Prsr.Param(1)))
                    strtemp += RegisterDisplay()
                Else : strtemp = "Wrong Number of Parameters" & vbCrLf
                End If
            Case "X"
                If Prsr.ParamCount = 1 Then
                    strtemp = RegisterModify(Prsr.Param(0), VelreLinMath.HexToInt(Prsr.Param(1)))
                    strtemp += RegisterDisplay()
                Else : strtemp = "Wrong Number of Parameters" & vbCrLf
                End If
            Case "Y"
                If Prsr.ParamCount = 1 Then
                    strtemp = RegisterModify(Prsr.Param(0), VelreLinMath.HexToInt(Prsr.Param(1)))
                    strtemp += RegisterDisplay()
                Else : strtemp = "Wrong Number of Parameters" & vbCrLf
                End If
            Case "CCR"
                If Prsr.ParamCount = 1 Then
                    strtemp = RegisterModify(Prsr.Param(0), VelreLinMath.HexToInt(Prsr.Param(1)))
                    strtemp += RegisterDisplay()
                Else : strtemp = "Wrong Number of Parameters" & vbCrLf
                End If

            Case "FBULK"
                strtemp = FlashBulk()

            Case "FLOAD"
                ''''''''''''''''''''''''''''''''''''''''''
                ''GUI ONLY FUNCTION
                ''''''''''''''''''''''''''''''''''''''''''
                If Prsr.ParamCount = 1 Then
                    ' Only the exact tokens ;B and ;M are recognised. One alone selects FLoad2 or
                    ' FLoad3, and the pair ;B ;M in that order selects FLoad4, so ;M ;B is
                    ' reported as invalid.
                    If Prsr.Param(1) = ";B" Then strtemp = FLoad2() Else If Prsr.Param(1) = ";M" Then strtemp = FLoad3() Else strtemp = "Invalid Parameter" & vbCrLf
                Else
                    If Prsr.ParamCount = 2 Then
                        If Prsr.Param(1) = ";B" And Prsr.Param(2) = ";M" Then strtemp = FLoad4() Else strtemp = "Invalid Parameter" & vbCrLf
                    Else
                        ' Reached with no parameters and also with three or more; both run the
                        ' plain S2 load.
                        strtemp = FLoad()
                    End If
                End If
            Case "RESET"
                strtemp = Reset()

            Case "DEVICE"
                strtemp = Device()

            Case "GO"
                If Prsr.ParamCount = 1 Then
                    ' GO runs only when writing PC succeeds; else that write's error is shown.
                    strtemp = RegisterModify("PC", VelreLinMath.HexToInt(Prsr.Param(1)))
                    If strtemp = "" Then strtemp = MonGo()
                Else
                    ' Without an address, no PC is written before MonGo runs.
                    strtemp = MonGo()
                End If
            Case "HALT"
                strtemp = Halt()

            Case "DISCON"
                ' ClosePort is not wrapped in a Try, so an exception from it leaves Command;
                ' otherwise the reply is DISCONNECTED.
                SerMonInt.ClosePort()
                strtemp = "DISCONNECTED" & vbCrLf

            Case "TRACE"
                strtemp = Trace()

            Case "TERM"
                ' The port is closed before the external terminal program starts, so this program
                ' does not hold it while the terminal runs. A failure to start the program is
                ' caught and its message returned.
                SerMonInt.ClosePort()
                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                ''GUI ONLY FUNCTION
                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                Try
                    Shell("C:\Program Files\TTERMPRO\ttermpro.exe", AppWinStyle.NormalFocus)
                    strtemp = "TERMINAL OPEN" & vbCrLf
                Catch ex As Exception
                    strtemp = ex.Message & vbCrLf
                    strtemp += "TERMINAL OPEN FAILED" & vbCrLf
                End Try

            Case Else
                strtemp = "Invalid Command" & vbCrLf

        End Select
        Return strtemp
    End Function
    ''' <summary>
    ''' Reset, MonGo, Trace, SetBR and Halt share one shape: empty text when the SerMon call returns
    ''' normally, otherwise the exception message after "Error: ".
    ''' </summary>
    Private Function Reset() As String

        Dim strtemp As String = ""

        Try

            SerMonInt.Reset()

        Catch ex As Exception
            strtemp = "Error: " & ex.Message & vbCrLf
        End Try

        Return strtemp

    End Function
    ''' <summary>
    ''' Starts target execution through SerMon.Go. The GO branch in Command may write PC before
    ''' calling this.
    ''' </summary>
    Private Function MonGo() As String

        Dim strtemp As String = ""

        Try

            SerMonInt.Go()

        Catch ex As Exception
            strtemp = "Error: " & ex.Message & vbCrLf
        End Try

        Return strtemp

    End Function
    ''' <summary>
    ''' Single-steps through SerMon.Trace and returns no register values; RD has to be issued to see
    ''' the new state.
    ''' </summary>
    Private Function Trace() As String

        Dim strtemp As String = ""

        Try

            SerMonInt.Trace()

        Catch ex As Exception
            strtemp = "Error: " & ex.Message & vbCrLf
        End Try

        Return strtemp

    End Function
    ''' <summary>
    ''' iPage arrives already narrowed to a byte by Command, and both values go to SerMon.Breakpoint
    ''' unchanged.
    ''' </summary>
    Private Function SetBR(ByVal iAddress As Integer, ByVal iPage As Byte) As String

        Dim strtemp As String = ""

        Try

            SerMonInt.Breakpoint(iAddress, iPage)

        Catch ex As Exception
            strtemp = "Error: " & ex.Message & vbCrLf
        End Try

        Return strtemp

    End Function
    Private Function Halt() As String

        Dim strtemp As String = ""

        Try

            SerMonInt.Halt()

        Catch ex As Exception
            strtemp = "Error: " & ex.Message & vbCrLf
        End Try

        Return strtemp

    End Function
    ''' <summary>
    ''' CONNECTED is returned only when Init returns without throwing. The Comport parameter shadows
    ''' the field of the same name, which Command sets separately.
    ''' </summary>
    Private Function Connect(ByVal Comport As Integer) As String

        Dim strtemp As String

        Try
            SerMonInt.Init(Comport)
            strtemp = "CONNECTED" & vbCrLf
        Catch ex As Exception
            strtemp = "Connection Error: " & ex.Message & vbCrLf
        End Try

        Return strtemp

    End Function
    ''' <summary>
    ''' Builds a hex dump of whole 16-byte rows. Each row reads 16 bytes with ReadBlock and prints
    ''' the row address as four hex digits, then the bytes in groups of four, then a text column.
    ''' </summary>
    Private Function MemoryDisplay(ByVal StartAddress As Integer, ByVal EndAddress As Integer) As String

        Dim Return8() As Byte
        Dim I As Integer, J As Integer, CurrentAddress As Integer, tempstr As String, EndAddr As Integer
        Dim NewMsg As frmMsg, NewMsgMade As Boolean

        NewMsg = New frmMsg

        ''Round down CurrentAddress to 16-byte Boundary
        CurrentAddress = (StartAddress \ 16) * 16
        EndAddr = EndAddress

        ' Example: start 0x123 with end 0 gives CurrentAddress 0x120 and EndAddr 0x12F, which is
        ' rounded to 0x120, so exactly one row is shown.
        If EndAddr = 0 Then EndAddr = CurrentAddress + 15

        ' The end is pulled back to the start of its row, because the loop below includes its
        ' last row.
        EndAddr = (EndAddr \ 16) * 16

        ' An end that lies below the start row after rounding is rejected without touching the
        ' target.
        If EndAddr >= CurrentAddress Then

            ' Both values are multiples of 16, so a difference over 512 means at least 0x210. The
            ' Loading window therefore appears only from 34 rows up.
            If (EndAddr - CurrentAddress) > 512 Then
                NewMsgMade = True
                NewMsg.lblStatus.Text = "Loading..."
                NewMsg.Show()
                ' Refresh paints the label before the blocking serial reads begin.
                NewMsg.lblStatus.Refresh()
            End If

            Try

                tempstr = "        +0 +1 +2 +3   +4 +5 +6 +7   +8 +9 +A +B   +C +D +E +F" & vbCrLf

                ' The end row is included: start 0x100 and end 0x120 give rows 0x100, 0x110 and
                ' 0x120.
                For I = 0 To (EndAddr - CurrentAddress) \ 16

                    ' The bytes are used at indexes 0 through 15 below, so the block returned here
                    ' must hold at least 16 bytes.
                    Return8 = SerMonInt.ReadBlock(CurrentAddress + 16 * I, 15)
                    tempstr = tempstr & Hex(CurrentAddress + 16 * I).PadLeft(4, "0") & "  "

                    For J = 0 To 15
                        ' A dash comes before bytes 0, 4, 8 and C, which matches the column groups
                        ' in the header.
                        If (J Mod 4) = 0 Then
                            tempstr = tempstr & "- " & Hex(Return8(J)).PadLeft(2, "0") & " "
                        Else
                            tempstr = tempstr & Hex(Return8(J)).PadLeft(2, "0") & " "
                        End If
                    Next
                    tempstr = tempstr & " "
                    For J = 0 To 15
                        ' Only bytes 32 to 126 are shown as characters; control codes and bytes
                        ' 127 and above print as a dot.
                        If Return8(J) < 127 And Return8(J) > 31 Then
                            tempstr = tempstr & Chr(Return8(J))
                        Else
                            tempstr = tempstr & "."
                        End If
                    Next
                    tempstr = tempstr & vbCrLf
                Next

            Catch ex As Exception

                ' Any failure throws away the rows already built and returns only the error, so a
                ' partial dump is never shown.
                tempstr = "Connection error: " & ex.Message & vbCrLf

            Finally
                If NewMsgMade Then NewMsg.Dispose()
            End Try

        Else
            tempstr = "EndAddress < StartAddress" & vbCrLf
        End If

        Return tempstr

    End Function
    ''' <summary>
    ''' Shows the same 16-byte rows as MemoryDisplay, but as eight 16-bit words with the
    ''' lower-addressed byte first, so the bytes 12 34 appear as 1234.
    ''' </summary>
    Private Function MemoryDisplayWord(ByVal StartAddress As Integer, ByVal EndAddress As Integer) As String

        Dim Return8() As Byte
        Dim I As Integer, J As Integer, CurrentAddress As Integer, tempstr As String, EndAddr As Integer
        Dim NewMsg As frmMsg, NewMsgMade As Boolean


        NewMsg = New frmMsg

        'Round down CurrentAddress and EndAddr to 16-byte Boundary
        CurrentAddress = (StartAddress \ 16) * 16
        EndAddr = EndAddress

        ' As in MemoryDisplay, an end of 0 shows only the first row, and the end is pulled back
        ' to the start of its row, which the loop includes. Example: start 0x100, end 0x11F gives
        ' EndAddr 0x110 and rows 0x100 and 0x110.
        If EndAddr = 0 Then EndAddr = CurrentAddress

        EndAddr = (EndAddr \ 16) * 16

        If EndAddr >= CurrentAddress Then

            If (EndAddr - CurrentAddress) > 512 Then
                NewMsgMade = True
                NewMsg.lblStatus.Text = "Loading..."
                NewMsg.Show()
                NewMsg.lblStatus.Refresh()
            End If

            Try

                tempstr = "         +0   +2     +4   +6     +8   +A     +C   +E" & vbCrLf

                For I = 0 To (EndAddr - CurrentAddress) \ 16
                    Return8 = SerMonInt.ReadBlock(CurrentAddress + 16 * I, 15)
                    tempstr = tempstr & Hex(CurrentAddress + 16 * I).PadLeft(4, "0") & "  "

                    ' Word J is made of bytes 2J and 2J+1. The dash comes before words 0, 2, 4 and
                    ' 6, which is every four bytes, matching the header columns +0, +4, +8 and +C.
                    For J = 0 To 7
                        If (J Mod 2) = 0 Then
                            tempstr = tempstr & "- " & Hex(Return8(J * 2)).PadLeft(2, "0") & Hex(Return8(J * 2 + 1)).PadLeft(2, "0") & " "
                        Else
                            tempstr = tempstr & Hex(Return8(J * 2)).PadLeft(2, "0") & Hex(Return8(J * 2 + 1)).PadLeft(2, "0") & " "
                        End If
                    Next
                    tempstr = tempstr & " "
                    ' The text column still covers all 16 bytes, not the eight words.
                    For J = 0 To 15
                        If Return8(J) < 127 And Return8(J) > 31 Then
                            tempstr = tempstr & Chr(Return8(J))
                        Else
                            tempstr = tempstr & "."
                        End If
                    Next
                    tempstr = tempstr & vbCrLf
                Next

            Catch ex As Exception

                tempstr = "Connection error: " & ex.Message & vbCrLf

            Finally
                If NewMsgMade Then NewMsg.Dispose()
            End Try

        Else
            tempstr = "EndAddress < StartAddress" & vbCrLf
        End If

        Return tempstr

    End Function
    ''' <summary>
    ''' Fills StartAddress through EndAddress inclusive with one byte value. It writes 128 bytes per
    ''' WriteBlock call and then makes one shorter call for the remainder; each call's count
    ''' argument is one less than the number of bytes it covers.
    ''' </summary>
    Private Function BlockFill(ByVal StartAddress As Integer, ByVal EndAddress As Integer, ByVal Data As Integer) As String

        Dim count As Integer, temp As String, requestedlength As Integer, temp1 As Integer
        Dim Blocks As Integer
        Dim DataBlock(128) As Byte

        Dim StartAddr As Integer
        Dim EndAddr As Integer

        'Reducing Critical Section
        StartAddr = StartAddress
        EndAddr = EndAddress

        ' A range is filled only when the start is strictly below the end; otherwise no write is
        ' made.
        If StartAddr < EndAddr Then

            'Calculate Byte Count
            requestedlength = EndAddr - StartAddr + 1

            'Sets up the Data Block for writing
            temp1 = requestedlength Mod 128
            ' Blocks is the index of the last full block and is -1 when fewer than 128 bytes are
            ' requested, so the loop below then does nothing. Example: start 0x1000 and end 0x112B
            ' give length 300, Blocks 1 and temp1 44, so full writes go to 0x1000 and 0x1080, then
            ' 44 bytes to 0x1100.
            Blocks = (requestedlength \ 128) - 1
            For count = 0 To 127
                ' Storing Data in a Byte element throws for values outside 0 to 255. This loop
                ' comes before the Try, so that exception leaves Command. Only elements 0 to 127
                ' are filled, and every write starts from the beginning of this buffer.
                DataBlock(count) = Data
            Next

            Try
                For count = 0 To Blocks
                    SerMonInt.WriteBlock(StartAddr + count * 128, 127, DataBlock)
                Next

                ' A nonzero remainder converts to True; an exact multiple of 128 skips this call.
                If temp1 Then
                    SerMonInt.WriteBlock(StartAddr + (Blocks + 1) * 128, temp1 - 1, DataBlock)
                End If

                temp = ""

            Catch ex As Exception
                temp = "Error: " & ex.Message & vbCrLf
            End Try

        Else
            temp = "StartAddress > EndAddress" & vbCrLf
        End If

        Return temp

    End Function
    ''' <summary>
    ''' Uses the same block scheme as BlockFill, but the buffer repeats the word high byte first and
    ''' the start is moved down to an even address.
    ''' </summary>
    Private Function BlockFillWord(ByVal StartAddress As Integer, ByVal EndAddress As Integer, ByVal Data As Integer) As String

        Dim count As Integer, temp As String, requestedlength As Integer, temp1 As Integer
        Dim Blocks As Integer
        Dim DataBlock(128) As Byte

        Dim StartAddr As Integer
        Dim EndAddr As Integer

        'Reducing Critical Section
        StartAddr = StartAddress
        EndAddr = EndAddress

        'Force even address
        If Not (StartAddr Mod 2 = 0) Then StartAddr -= 1

        ' Because the start may move down first, a range of 0x1001 to 0x1001 becomes 0x1000 to
        ' 0x1001 and fills one word.
        If StartAddr < EndAddr Then

            'Calculate Byte Count
            requestedlength = EndAddr - StartAddr + 1

            'Sets up the Data Block for writing
            temp1 = requestedlength Mod 128
            ' An odd length ends on a high byte. For data 0x1234, a range of 0x1000 to 0x1004
            ' writes 12 34 12 34 12.
            Blocks = (requestedlength \ 128) - 1

            For count = 0 To 63
                ' Data 0x1234 splits into 0x12 and 0x34. CByte throws when the high byte is
                ' outside 0 to 255, which happens for negative Data or for Data of 0x10000 and up.
                ' This loop runs before the Try, so that exception leaves Command.
                DataBlock(count * 2) = CByte(Data \ 256) : DataBlock(count * 2 + 1) = CByte(Data - (Data \ 256) * 256)
            Next

            Try
                For count = 0 To Blocks
                    SerMonInt.WriteBlock(StartAddr + count * 128, 127, DataBlock)
                Next

                If temp1 Then
                    SerMonInt.WriteBlock(StartAddr + (Blocks + 1) * 128, temp1 - 1, DataBlock)
                End If

                temp = ""

            Catch ex As Exception
                temp = "Error: " & ex.Message & vbCrLf
            End Try

        Else
            temp = "StartAddress > EndAddress" & vbCrLf
        End If

        Return temp

    End Function
    ''' <summary>
    ''' Returns empty text on success. A failure returns the bare exception message followed by a
    ''' blank line, without the "Error: " prefix used by other helpers.
    ''' </summary>
    Private Function MemoryModifyWord(ByVal Address As Integer, ByVal data As Integer) As String

        Try

            SerMonInt.WriteWord(Address, data)
            MemoryModifyWord = ""

        Catch ex As Exception
            MemoryModifyWord = ex.Message & vbCrLf & vbCrLf
        End Try

    End Function
    Private Function MemoryModify(ByVal Address As Integer, ByVal data As Integer) As String

        Try

            ' CByte runs inside the Try, so data outside 0 to 255 returns the overflow message and
            ' nothing is written.
            SerMonInt.WriteByte(Address, CByte(data))
            MemoryModify = ""

        Catch ex As Exception
            MemoryModify = ex.Message & vbCrLf & vbCrLf
        End Try

    End Function
    ''' <summary>
    ''' The return value starts as Nothing, which string concatenation treats as empty, and each
    ''' help line is appended to it in turn.
    ''' </summary>
    Public Function Help() As String

        Help += vbCrLf
        Help += "--- REGISTER ---" & vbCrLf
        Help += " RD - Register Display" & vbCrLf
        Help += " RM <RegisterName> <Data8/16> - Register Modify" & vbCrLf
        Help += " CCR <Data8> - Set CCR register" & vbCrLf
        Help += " D <Data16> - Set D register" & vbCrLf
        Help += " PC <Data16> - Set PC register" & vbCrLf
        Help += " PP <Data8> - Set PP register" & vbCrLf
        Help += " SP <Data16> - Set SP register" & vbCrLf
        Help += " X <Data16> - Set X register" & vbCrLf
        Help += " Y <Data16> - Set Y register" & vbCrLf

        Help += "--- MEMORY MODIFY ---" & vbCrLf
        Help += " BF <StartAdd> <EndAdd> <Data8> - Block fill byte" & vbCrLf
        Help += " BFW <StartAdd> <EndAdd> <Data16> - Block fill word" & vbCrLf
        Help += " MD <StartAdd> [<EndAdd>] - Memory display" & vbCrLf
        Help += " MDW <StartAdd> [<EndAdd>] - Memory display word" & vbCrLf
        Help += " MM <Address> <Data8> - Memory modify byte" & vbCrLf
        Help += " MMW <Address> <Data16> - Memory modify word" & vbCrLf

        Help += "--- FLASH ---" & vbCrLf
        Help += " FBULK - Flash bulk erase" & vbCrLf
        Help += " FLOAD [;B][;M] - Flash load" & vbCrLf

        Help += "--- DEVICE INFO ---" & vbCrLf
        Help += " DEVICE - Get device name" & vbCrLf

        Help += "--- GO/HALT ---" & vbCrLf
        Help += " GO [<StartAddress>] - Start execution" & vbCrLf
        Help += " HALT - Halt execution" & vbCrLf
        Help += " RESET - Reset target" & vbCrLf
        Help += " TRACE - Execute one instruction" & vbCrLf
        Help += " BR <Address16> <PPage> - Set breakpoint at specified address" & vbCrLf

        Help += "--- GUI ---" & vbCrLf
        Help += " CON <Comport> - Connect to target" & vbCrLf
        Help += " DISCON - Disconnect from target" & vbCrLf
        Help += " EXIT - Terminate GUI" & vbCrLf
        Help += " HELP - Display help" & vbCrLf
        Help += " OP <Opacity%> - Set main gui opacity" & vbCrLf

        Help += vbCrLf

    End Function
    Private Function Opacity(ByVal Value As Integer) As String

        ' Values from 30 to 100 percent are applied and anything else leaves the form unchanged.
        ' The current value is reported either way, so OP 20 answers with the old opacity, while
        ' OP 75 sets 0.75.
        If Value <= 100 And Value >= 30 Then
            Form.ActiveForm.Opacity = Value / 100
            Form.ActiveForm.Refresh()
        End If
        Opacity = "OPACITY NOW " & Form.ActiveForm.Opacity * 100 & "%" & vbCrLf

    End Function
    ''' <summary>
    ''' The Erasing window is shown and painted before EraseAll blocks. Finally disposes it whether
    ''' the erase succeeds or throws.
    ''' </summary>
    Private Function FlashBulk() As String
        Dim Msg As frmMsg
        Msg = New frmMsg
        Msg.lblStatus.Text = "Erasing..."
        Msg.Show()
        Msg.lblStatus.Refresh()

        Try
            SerMonInt.EraseAll()
            FlashBulk = ""
        Catch ex As Exception
            FlashBulk = "Error:" & ex.Message & vbCrLf
        Finally
            Msg.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' PP is read from memory address 48 before the CPU registers are read. A failure in either
    ''' read replaces the whole display with one error line.
    ''' </summary>
    Private Function RegisterDisplay() As String
        Dim PP As Byte
        Dim Regs As SerMon.RegType
        Try
            PP = SerMonInt.ReadByte(48)
            Regs = SerMonInt.ReadRegs()

            RegisterDisplay = "PP  PC    SP    X     Y    D = A:B   CCR = SXHI NZVC" & vbCrLf
            RegisterDisplay &= Hex(PP).PadLeft(2, "0") & " " & Hex(Regs.PC).PadLeft(4, "0")
            RegisterDisplay &= "  " & Hex(Regs.SP).PadLeft(4, "0")
            RegisterDisplay &= "  " & Hex(Regs.IX).PadLeft(4, "0")
            RegisterDisplay &= "  " & Hex(Regs.IY).PadLeft(4, "0")
            ' D is split into A, the high byte, and B, the low byte, so D 0x1234 prints as 12:34.
            RegisterDisplay &= "     " & Hex(Regs.D \ 256).PadLeft(2, "0") & ":" & Hex(Regs.D - (Regs.D \ 256) * 256).PadLeft(2, "0")
            RegisterDisplay &= "        " & VelreLinMath.BitSet(Regs.CCR, 7) & VelreLinMath.BitSet(Regs.CCR, 6) & VelreLinMath.BitSet(Regs.CCR, 5) & VelreLinMath.BitSet(Regs.CCR, 4)
            RegisterDisplay &= " " & VelreLinMath.BitSet(Regs.CCR, 3) & VelreLinMath.BitSet(Regs.CCR, 2) & VelreLinMath.BitSet(Regs.CCR, 1) & VelreLinMath.BitSet(Regs.CCR, 0)
            RegisterDisplay &= vbCrLf

        Catch ex As Exception
            RegisterDisplay = "Error: " & ex.Message & vbCrLf
        End Try

    End Function
    ''' <summary>
    ''' Returns empty text on success. A name with no Case here passes through the Select without
    ''' any write and also returns empty text.
    ''' </summary>
    Private Function RegisterModify(ByVal RegisterName As String, ByVal data As Integer) As String

        Try

            RegisterModify = ""

            Select Case RegisterName

                Case "PC"
                    SerMonInt.WritePC(data)

                Case "SP"
                    SerMonInt.WriteSP(data)

                Case "D"
                    SerMonInt.WriteD(data)

                Case "X"
                    SerMonInt.WriteIX(data)

                Case "Y"
                    SerMonInt.WriteIY(data)

                Case "CCR"
                    ' Only values above 255 are caught here. A negative value reaches CByte, which
                    ' throws, and the Catch turns that into an "Error: " line.
                    If data > 255 Then
                        RegisterModify = "DATA OUT OF RANGE" & vbCrLf : Exit Function
                    End If
                    SerMonInt.WriteCCR(CByte(data))
                Case "PP"
                    If data > 255 Then
                        RegisterModify = "DATA OUT OF RANGE" & vbCrLf
                    Else : SerMonInt.WriteByte(&H30, CByte(data))
                    End If
            End Select

        Catch ex As Exception
            RegisterModify = "Error: " & ex.Message & vbCrLf
        End Try

    End Function
    ''' <summary>
    ''' Asks for one S2 file and hands it to Fload.FloadS2. FLoad2, FLoad3 and FLoad4 follow the
    ''' same steps with a different filter, title and Fload method.
    ''' </summary>
    Public Function FLoad() As String
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ''GUI ONLY FUNCTION
        ''''''''''''''''''''''''''''''''''''''''''
        Dim fd As OpenFileDialog
        Dim FileName As String
        Dim F As Fload

        fd = New OpenFileDialog

        fd.Filter = "S2 Record(*.S2)|*.s2"
        fd.Title = "Fload"
        fd.ShowDialog()
        ' This is preset so that a cancelled dialog, which leaves FileName empty, returns this
        ' text. The ShowDialog result itself is not checked. Own, the main window, is repainted
        ' below: under Mono no form is active yet when the dialog has just closed.
        FLoad = "No Filename Given" & vbCrLf

        FileName = fd.FileName

        If Not (FileName = "") Then
            Own.Refresh()

            ' The Fload form gets Own as its owner and is shown before the load runs. Finally
            ' disposes it whether the load succeeds or throws, and a line break is appended to its
            ' result.
            F = New Fload(Own)

            Try
                F.Show()
                FLoad = F.FloadS2(FileName) & vbCrLf
            Catch ex As Exception
                FLoad = "Error: " & ex.Message & vbCrLf
            Finally
                F.Dispose()
            End Try
        End If

    End Function
    ''' <summary>
    ''' Banked variant, chosen by FLOAD ;B. Its filter also accepts S19 and Sx files, and the file
    ''' is loaded with FloadS2B.
    ''' </summary>
    Public Function FLoad2() As String
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ''GUI ONLY FUNCTION
        ''''''''''''''''''''''''''''''''''''''''''
        Dim fd As OpenFileDialog
        Dim FileName As String
        Dim F As Fload

        fd = New OpenFileDialog

        fd.Filter = "S19, S2, Sx Records|*.s19;*.s2;*.sx|S19 Record(*.S19)|*.s19|S2 Record(*.S2)|*.s2|Sx Record(*.Sx)|*.sx"
        fd.Title = "Fload Banked"
        fd.ShowDialog()
        ' As in FLoad, an empty FileName skips the load and leaves this text as the result.
        FLoad2 = "No Filename Given" & vbCrLf

        FileName = fd.FileName

        If Not (FileName = "") Then

            Own.Refresh()

            F = New Fload(Own)

            Try
                F.Show()
                FLoad2 = F.FloadS2B(FileName) & vbCrLf
            Catch ex As Exception
                FLoad2 = "Error: " & ex.Message & vbCrLf
            Finally
                F.Dispose()
            End Try
        End If

    End Function
    ''' <summary>
    ''' Chosen by FLOAD ;M; it accepts S2 files only and loads them with FloadS2M.
    ''' </summary>
    Public Function FLoad3() As String
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ''GUI ONLY FUNCTION
        ''''''''''''''''''''''''''''''''''''''''''
        Dim fd As OpenFileDialog
        Dim FileName As String
        Dim F As Fload

        fd = New OpenFileDialog

        fd.Filter = "S2 Record(*.S2)|*.s2"
        fd.Title = "Fload ;M"
        fd.ShowDialog()
        FLoad3 = "No Filename Given" & vbCrLf

        FileName = fd.FileName

        If Not (FileName = "") Then
            Own.Refresh()

            F = New Fload(Own)

            Try
                F.Show()
                FLoad3 = F.FloadS2M(FileName) & vbCrLf
            Catch ex As Exception
                FLoad3 = "Error: " & ex.Message & vbCrLf
            Finally
                F.Dispose()
            End Try
        End If

    End Function
    ''' <summary>
    ''' Chosen by FLOAD ;B ;M; it accepts the banked file types and loads them with FloadS2BM.
    ''' </summary>
    Public Function FLoad4() As String
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ''GUI ONLY FUNCTION
        ''''''''''''''''''''''''''''''''''''''''''
        Dim fd As OpenFileDialog
        Dim FileName As String
        Dim F As Fload

        fd = New OpenFileDialog
        fd.Filter = "S19, S2, Sx Records|*.s19;*.s2;*.sx|S19 Record(*.S19)|*.s19|S2 Record(*.S2)|*.s2|Sx Record(*.Sx)|*.sx"
        fd.Title = "Fload Banked ;M"
        fd.ShowDialog()
        FLoad4 = "No Filename Given" & vbCrLf

        FileName = fd.FileName

        If Not (FileName = "") Then

            Own.Refresh()
            F = New Fload(Own)

            Try
                F.Show()
                FLoad4 = F.FloadS2BM(FileName) & vbCrLf
            Catch ex As Exception
                FLoad4 = "Error: " & ex.Message & vbCrLf
            Finally
                F.Dispose()
            End Try
        End If
    End Function
    ''' <summary>
    ''' A line break is appended to the device text from SerMon; a failure returns an "Error: " line
    ''' instead.
    ''' </summary>
    Private Function Device() As String

        Try
            Device = SerMonInt.DeviceInfo() & vbCrLf
        Catch ex As Exception
            Device = "Error: " & ex.Message & vbCrLf
        End Try

    End Function


End Class
