Namespace My

  Partial Friend Class MyApplication

    ''' <summary>
    ''' Starts the trace as the other programs do, before the main form loads: the switches DEBUG,
    ''' DEBUGMAX and DEBUGOFF on the command line choose the mode.
    ''' </summary>
    Private Sub MyApplication_Startup(sender As Object, e As ApplicationServices.StartupEventArgs) Handles Me.Startup
      InitDebug("", e.CommandLine.ToList)
    End Sub

  End Class

End Namespace
