Namespace My
    ' The start: MyType WindowsForms supplies My.Application and its Sub Main, which opens the
    ' form set here as the main window.
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = New Bug12
        End Sub
    End Class
End Namespace
