''' <summary>
''' The program's start: the switches read from the command line before frmMain loads, and the
''' creation that frmMain starts for /CREATE.
''' </summary>
Public Module modStartup

    ''' <summary>The configuration frmMain shows; /FILENAME= gives its path.</summary>
    Public Configuration As New ListenAgainConfiguration
    ''' <summary>/FILENAME= was given: frmMain reads the file at load.</summary>
    Public ConfigFileSpecified As Boolean
    ''' <summary>/CREATE: create the audio file once the configuration is read.</summary>
    Public AutoCreate As Boolean
    ''' <summary>/EXIT or /QUIT: close once loaded (and created).</summary>
    Public AutoExit As Boolean
    ''' <summary>/SILENT: no sign-in window may be shown.</summary>
    Public SilentMode As Boolean
    ''' <summary>/PB: started by Playback with a scratch configuration file.</summary>
    Public LaunchedFromPlayback As Boolean

    Public AppMetrics As New Metrics.ObjectWatcher(My.Application)

    ''' <summary>
    ''' Reads the switches (case-insensitive) and starts the trace, which reads /DEBUG itself.
    ''' </summary>
    Public Sub ReadCommandLine(args As IEnumerable(Of String))
        For Each arg As String In args
            Dim sw As String = arg.Trim
            If sw.StartsWith("/FILENAME=", StringComparison.OrdinalIgnoreCase) Then
                Configuration = New ListenAgainConfiguration(sw.Substring("/FILENAME=".Length).Trim(""""c))
                ConfigFileSpecified = True
            Else
                Select Case sw.ToUpperInvariant
                    Case "/CREATE" : AutoCreate = True
                    Case "/EXIT", "/QUIT" : AutoExit = True
                    Case "/SILENT" : SilentMode = True
                    Case "/PB" : LaunchedFromPlayback = True
                End Select
            End If
        Next

        ___BRDebug.InitDebug(args.ToList)
    End Sub

    ''' <summary>
    ''' Creates and publishes the configuration's audio file as the Create button does, reporting
    ''' to the form.
    ''' </summary>
    Public Async Function CreateListenAgainAsync(form As frmMain, config As ListenAgainConfiguration) As Task
        Dim creator As New ListenAgainCreator With {.Configuration = config, .ProgressCallback = form}
        Try
            Await creator.CreateListenAgainAsync()
        Catch ex As Exception
            ___BRDebug.ReportError("creating the Listen Again", ex, SilentMode)
        Finally
            creator.Close()
        End Try
    End Function

End Module
