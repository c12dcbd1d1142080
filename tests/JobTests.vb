''' <summary>
''' One test a job of ../shared/JOBS.md, typed into the CLI of the main window against the
''' stand-in target, then the rules they rest on. EXIT ends the process and has no test.
''' </summary>
Public Class JobTests
    Implements IClassFixture(Of BoardFixture)
    ''' <summary>
    ''' The fixture is built once for the class, so memory, registers and the connection carry over
    ''' between tests; each test writes what it later reads and puts back what it changes.
    ''' </summary>
    Private Board As BoardFixture

    Public Sub New(ByVal Fixture As BoardFixture)
        Board = Fixture
    End Sub

    Private Function Run(ByVal Line As String) As String
        Return Board.Run(Line)
    End Function

    ' Rows of an MD or MDW answer, without its header.
    Private Function Rows(ByVal Answer As String) As String()
        ' Empty entries are dropped, so a trailing CRLF adds no row, and the first line, the
        ' header, is skipped.
        Return Answer.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries).Skip(1).ToArray()
    End Function

    ' An S-record line of the given type, address and data, with its checksum.
    Private Function SRec(ByVal Type As String, ByVal Address As String, ByVal Data As String) As String
        ' The count covers address, data and checksum: address "1200" with data "06" gives
        ' (4+2)\2+1 = 4, body 04120006 sums to 28, and the checksum is 255-28 = 227 ($E3), so all
        ' bytes together sum to 255 as the loader requires.
        Dim Body As String = Hex((Address.Length + Data.Length) \ 2 + 1).PadLeft(2, "0") & Address & Data
        Dim Sum As Integer, I As Integer
        For I = 1 To Body.Length Step 2
            Sum += VelreLinMath.HexToInt(Mid(Body, I, 2))
        Next
        Return "S" & Type & Body & Hex(255 - Sum Mod 256).PadLeft(2, "0")
    End Function

    Private Function Load(ByVal Loader As String, ByVal ParamArray Lines() As String) As String
        Dim FileName As String = Path.GetTempFileName()
        File.WriteAllLines(FileName, Lines)
        Dim F As New Fload(Board.Main)
        Try
            ' CallByName picks one of the four public loaders by name; Finally removes the window
            ' and the file even when the loader throws.
            Return CallByName(F, Loader, CallType.Method, FileName)
        Finally
            F.Dispose()
            File.Delete(FileName)
        End Try
    End Function

    <Fact>
    Public Sub StartWindowShowsTypedLineAndAnswer()
        Dim Boxes = Board.Main.Controls.OfType(Of TextBox)()
        Dim Input As TextBox = Boxes.First(Function(B) Not B.ReadOnly)
        Input.Text = "help"
        ' The private Enter handler is invoked through reflection rather than by a key press; a
        ' KeyEventArgs built from Keys.Enter gives it KeyCode Enter.
        GetType(Bug12).GetMethod("txtInput_KeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Board.Main, New Object() {Input, New KeyEventArgs(Keys.Enter)})
        Assert.Contains("> help" & vbCrLf & vbCrLf & "--- REGISTER ---", Boxes.First(Function(B) B.ReadOnly).Text)
        Assert.Equal("", Input.Text)
    End Sub

    <Fact>
    Public Sub ConnectAndDisconnect()
        Try
            Assert.Equal("DISCONNECTED" & vbCrLf, Run("DISCON"))
            Assert.StartsWith("Connection error: ", Run("MD 1000"))
            Assert.StartsWith("Connection Error: ", Run("CON 99"))
        Finally
            ' Reconnecting in Finally keeps COM7 open for later tests even when an assertion
            ' fails.
            Assert.Equal("CONNECTED" & vbCrLf, Run("CON 7"))
        End Try
    End Sub

    <Fact>
    Public Sub RegisterModifyAndDisplay()
        For Each Line As String In {"RM SP 3C00", "RM X 1234", "RM Y 5678", "RM CCR D5", "RM PP 31", "D ABCD"}
            Run(Line)
        Next
        ' CCR $D5 is 1101 0101 in binary; the row holds PP, PC, SP, X, Y, D as high:low, then CCR.
        Assert.EndsWith("31 4000  3C00  1234  5678     AB:CD        1101 0101" & vbCrLf, Run("PC 4000"))
    End Sub

    <Fact>
    Public Sub MemoryModifyAndDisplay()
        Assert.Equal("", Run("MM 1000 41"))
        ' The word goes high byte first, so $42 lands at $1001 and $43 at $1002, and the ASCII
        ' column reads ABC.
        Assert.Equal("", Run("MMW 1001 4243"))
        Assert.StartsWith("1000  - 41 42 43 ", Rows(Run("MD 1000"))(0))
        Assert.Contains(" ABC", Rows(Run("MD 1000"))(0))
        Assert.StartsWith("1000  - 4142 43", Rows(Run("MDW 1000"))(0))
    End Sub

    <Fact>
    Public Sub MemoryDisplayShowsRowsFromStartThroughEnd()
        Assert.Single(Rows(Run("MD 1000 1005")))
        Assert.Single(Rows(Run("MD 1000")))
        Assert.Single(Rows(Run("MDW 1000")))
        Dim Answer() As String = Rows(Run("MD 1000 1100"))
        ' Rows are 16 bytes, so $1000 through $1100 takes the rows $1000 to $10F0 plus one for
        ' $1100: 17.
        Assert.Equal(17, Answer.Length)
        Assert.StartsWith("1100", Answer(16))
        Answer = Rows(Run("MDW 1000 1010"))
        Assert.Equal(2, Answer.Length)
        Assert.StartsWith("1010", Answer(1))
        Assert.Equal("EndAddress < StartAddress" & vbCrLf, Run("MD 1010 1000"))
    End Sub

    <Fact>
    Public Sub BlockFillWritesFullBlocksAndRemainder()
        ' Clearing first makes the byte after each end address a known 00.
        Run("BF 1400 1510 0")
        Assert.Equal("", Run("BF 1400 1504 AA"))
        Assert.StartsWith("1400  - AA AA", Rows(Run("MD 1400"))(0))
        ' The end address is inclusive, so the $1500 row holds five AA, then 00 at $1505.
        Assert.StartsWith("1500  - AA AA AA AA - AA 00", Rows(Run("MD 1500"))(0))
        Run("BF 2000 2110 0")
        Assert.Equal("", Run("BFW 2001 2103 1234"))
        Assert.StartsWith("2000  - 12 34 12 34", Rows(Run("MD 2000"))(0))
        Assert.StartsWith("2100  - 12 34 12 34 - 00 00", Rows(Run("MD 2100"))(0))
    End Sub

    <Fact>
    Public Sub FlashBulkErasesAllButTheMonitor()
        Run("MM 4000 12")
        Run("MM F800 55")
        ' The erase clears the flash page behind $4000 but not $F800-$FFFF, so the $55 there
        ' stays.
        Assert.Equal("", Run("FBULK"))
        Assert.StartsWith("4000  - FF FF", Rows(Run("MD 4000"))(0))
        Assert.StartsWith("F800  - 55", Rows(Run("MD F800"))(0))
    End Sub

    <Fact>
    Public Sub DeviceNamesThePartID()
        Assert.Equal("PART ID $03C2" & vbCrLf, Run("DEVICE"))
    End Sub

    <Fact>
    Public Sub RunControlAndRunModeRefusal()
        ' GO sets run mode, in which RD is refused; after HALT, TRACE is accepted and RD shows the
        ' 4100 that GO was given.
        Assert.Equal("", Run("GO 4100"))
        Assert.Equal("Error: Command not allowed in run mode" & vbCrLf, Run("RD"))
        Assert.Equal("", Run("HALT"))
        Assert.Equal("", Run("TRACE"))
        Assert.Contains(" 4100 ", Run("RD"))
        ' RESET gets no prompt; the next command still works because each one discards pending
        ' input first.
        Assert.Equal("", Run("RESET"))
        Assert.StartsWith("PP ", Run("RD"))
    End Sub

    <Fact>
    Public Sub BreakpointSetsModuleRegisters()
        Assert.Equal("", Run("BR 4000 3C"))
        ' Breakpoint writes 0 to $29, $80 to $28, $3C to $2A and $4000 high byte first to $2B-$2C,
        ' so from $28 the row reads 80 00 3C 40 00.
        Assert.StartsWith("0020  - 00 00 00 00 - 00 00 00 00 - 80 00 3C 40 - 00", Rows(Run("MD 20"))(0))
    End Sub

    <Fact>
    Public Sub OpacityOfTheActiveWindow()
        Assert.Equal("OPACITY NOW 50%" & vbCrLf, Run("OP 50"))
        Assert.Equal("OPACITY NOW 50%" & vbCrLf, Run("OP 5"))
        ' This restores the opacity for later tests.
        Run("OP 100")
    End Sub

    <Fact>
    Public Sub TerminalClosesThePort()
        Try
            Assert.Equal("TERMINAL OPEN" & vbCrLf, Run("TERM"))
            Assert.StartsWith("Error: ", Run("RD"))
        Finally
            Run("CON 7")
        End Try
    End Sub

    <Fact>
    Public Sub FloadLinearAndBankedAddresses()
        ' S0 and S9 fail the address-length check and are skipped; linear $0E0000 is page $0E0000
        ' \ $4000 = $38 at $8000, which PP 38 then shows.
        Assert.Equal("3 bytes written", Load("FloadS2", SRec("0", "0000", "41"), SRec("2", "0E0000", "010203"), SRec("9", "0000", "")))
        Run("PP 38")
        Assert.StartsWith("8000  - 01 02 03", Rows(Run("MD 8000"))(0))
        ' Banked $398000 carries page $39 in its top byte; the S1 byte at $1200 needs no PPAGE,
        ' giving 2+1 = 3 bytes.
        Assert.Equal("3 bytes written", Load("FloadS2B", SRec("2", "398000", "0405"), SRec("1", "1200", "06")))
        Run("PP 39")
        Assert.StartsWith("8000  - 04 05", Rows(Run("MD 8000"))(0))
        Assert.StartsWith("1200  - 06", Rows(Run("MD 1200"))(0))
    End Sub

    <Fact>
    Public Sub FloadMonitorOptionMovesVectors()
        Load("FloadS2B", SRec("1", "FFFE", "1111"))
        ' Linear $0FFF80 is page $3F at $BF80, moved $800 down to $B780, which is $F780 in page
        ' $3F.
        Load("FloadS2M", SRec("2", "0FFF80", "AB"))
        ' A plain S1 $FFFE with ;M moves to $F7FE, while the first load without ;M left 11 11 at
        ' $FFFE.
        Load("FloadS2BM", SRec("1", "FFFE", "CDEF"))
        Assert.StartsWith("F780  - AB", Rows(Run("MD F780"))(0))
        Assert.Contains(" CD EF  ", Rows(Run("MD F7F0"))(0))
        Assert.Contains(" 11 11  ", Rows(Run("MD FFF0"))(0))
    End Sub

    <Fact>
    Public Sub FloadRefusesBadLinesWithTheirNumber()
        Dim Bad As String = SRec("2", "0E0000", "01")
        Assert.Equal("Line 2: checksum error", Load("FloadS2", SRec("0", "0000", ""), Bad.Substring(0, Bad.Length - 2) & "00"))
        Assert.Equal("Line 1: not an S-record", Load("FloadS2", "hello"))
    End Sub

    <Fact>
    Public Sub MistakesGiveTheirMessages()
        Assert.Equal("Invalid Command" & vbCrLf, Run("FOO"))
        Assert.Equal("Wrong Number of Parameters" & vbCrLf, Run("MM 1000"))
        Assert.Equal("StartAddress > EndAddress" & vbCrLf, Run("BF 1001 1000 0"))
        Assert.Equal("DATA OUT OF RANGE" & vbCrLf, Run("RM CCR 100"))
    End Sub
End Class
