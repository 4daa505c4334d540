Namespace My

    ' Startup: raised after the application starts, before the main form is created.
    Partial Friend Class MyApplication

        Private Sub MyApplication_Startup(sender As Object, e As ApplicationServices.StartupEventArgs) Handles Me.Startup
            ReadCommandLine(e.CommandLine)
        End Sub

    End Class

End Namespace
