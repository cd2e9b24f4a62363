Namespace My
    Partial Friend Class MyApplication
        'The uninstall: a start with /remove on its command line runs Form1.Remove and shows no window
        Private Sub MyApplication_Startup(sender As Object, e As ApplicationServices.StartupEventArgs) Handles Me.Startup
            If e.CommandLine.Contains("/remove") Then
                Form1.Remove()
                e.Cancel = True
            End If
        End Sub
    End Class
End Namespace
