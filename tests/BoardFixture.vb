''' <summary>
''' Starts the stand-in target on a pseudo-terminal linked as COM7 in a folder of its own, the
''' way stubs/run does, opens the main window there and connects its CLI with CON 7.
''' </summary>
Public Class BoardFixture
    Implements IDisposable
    Public Main As Bug12
    Private Socat As Process
    Private WorkDir As String = Path.Combine(Path.GetTempPath(), "ubug12-tests-" & Process.GetCurrentProcess().Id)

    Public Sub New()
        Dim Here As String = AppDomain.CurrentDomain.BaseDirectory
        Directory.CreateDirectory(Path.Combine(WorkDir, "bin/C:"))
        Directory.SetCurrentDirectory(WorkDir)
        ' The terminal stand-in goes on PATH under the names Mono's Shell needs, as in stubs/run.
        For Each Name As String In {"C:\Program", "C:/Program"}
            Process.Start("ln", "-s " & Path.GetFullPath(Path.Combine(Here, "../../../../stubs/ttermpro")) & " ""bin/" & Name & """").WaitForExit()
        Next
        Environment.SetEnvironmentVariable("PATH", Path.Combine(WorkDir, "bin") & ":" & Environment.GetEnvironmentVariable("PATH"))
        Socat = Process.Start("socat", "pty,link=COM7,raw,echo=0 EXEC:""mono " & Path.Combine(Here, "Target.exe") & """")
        Do Until File.Exists("COM7")
            Threading.Thread.Sleep(100)
        Loop
        Threading.Thread.Sleep(1000)

        Main = New Bug12
        Main.Show()
        Main.Activate()
        Application.DoEvents()
        Run("CON 7")
    End Sub

    Public Function Run(ByVal Line As String) As String
        Return Main.CLIInt.Command(Line)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Main.CLIInt.SerMonInt.ClosePort()
        Socat.Kill()
        Directory.SetCurrentDirectory(Path.GetTempPath())
        Directory.Delete(WorkDir, True)
    End Sub
End Class
