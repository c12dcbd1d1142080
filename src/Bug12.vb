''' <summary>
''' The main window: a console. Enter passes the input line to CLI.Command and shows the line with
''' the text that came back. Its one CLI is public, so Fload writes through the SerMon CON opened.
''' </summary>
Public Class Bug12
    Inherits Form
    Public CLIInt As CLI
    Private txtOutput As New TextBox
    Private WithEvents txtInput As New TextBox

    Public Sub New()
        CLIInt = New CLI(Me)
        Text = "uBug12"
        ClientSize = New Size(720, 480)
        txtOutput.Multiline = True
        txtOutput.ReadOnly = True
        txtOutput.ScrollBars = ScrollBars.Vertical
        ' Fixed pitch, so the columns of MD, MDW and RD line up.
        txtOutput.Font = New Font(FontFamily.GenericMonospace, 9)
        txtOutput.Dock = DockStyle.Fill
        txtInput.Dock = DockStyle.Bottom
        Controls.Add(txtOutput)
        Controls.Add(txtInput)
        ActiveControl = txtInput
    End Sub

    Private Sub txtInput_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles txtInput.KeyDown
        Dim strtemp As String
        If e.KeyCode <> Keys.Enter Then Exit Sub
        e.SuppressKeyPress = True

        ' Some exceptions leave Command (see BR and BF in CLI). Under Mono one that escapes this
        ' handler ends the program, so its message is shown instead.
        Try
            strtemp = CLIInt.Command(txtInput.Text)
        Catch ex As Exception
            strtemp = ex.Message & vbCrLf
        End Try

        txtOutput.AppendText("> " & txtInput.Text & vbCrLf & strtemp)
        txtInput.Clear()
    End Sub
End Class
