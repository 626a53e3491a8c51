Namespace My
    ''' <summary>
    ''' The start: with arguments the command line runs (FormMain.RunCli) and the process ends with
    ''' its code; without, FormMain opens.
    ''' </summary>
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = New FormMain
        End Sub

        Private Sub MyApplication_Startup(sender As Object, e As ApplicationServices.StartupEventArgs) Handles Me.Startup
            If e.CommandLine.Count > 0 Then Environment.Exit(FormMain.RunCli(e.CommandLine))
        End Sub
    End Class
End Namespace
