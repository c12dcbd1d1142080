''' <summary>
''' Splits one console line at runs of spaces, upper-cased. Command and Param(0) are the first
''' word, Param(1) to Param(ParamCount) the words after it, and any Param past the last is "".
''' </summary>
Public Class Parser
    Public Command As String
    Public ParamCount As Integer
    Private Words() As String

    Public Sub New(ByVal strLine As String)
        Words = UCase(strLine).Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        ' An empty line leaves Command as "", which CLI reports as an Invalid Command.
        If Words.Length = 0 Then Words = New String() {""}
        Command = Words(0)
        ParamCount = Words.Length - 1
    End Sub

    Public Function Param(ByVal Index As Integer) As String
        If Index < Words.Length Then Return Words(Index)
        Return ""
    End Function
End Class
