Public Class ListenAgainStartTests

    <Fact>
    Public Sub SwitchesSetTheStartState()
        Try
            modStartup.ReadCommandLine({"/FILENAME=""/tmp/my show.la5""", "/create", "/QUIT", "/SILENT", "/PB"})

            Assert.True(modStartup.ConfigFileSpecified)
            Assert.Equal("/tmp/my show.la5", modStartup.Configuration.Path)
            Assert.True(modStartup.AutoCreate)
            Assert.True(modStartup.AutoExit)
            Assert.True(modStartup.SilentMode)
            Assert.True(modStartup.LaunchedFromPlayback)
        Finally
            modStartup.Configuration = New ListenAgainConfiguration
            modStartup.ConfigFileSpecified = False
            modStartup.AutoCreate = False
            modStartup.AutoExit = False
            modStartup.SilentMode = False
            modStartup.LaunchedFromPlayback = False
        End Try
    End Sub

    <Fact>
    Public Sub NameTagsExpandAirAndCurrentDates()
        Dim creator As New ListenAgainCreator
        Dim airUtc = New Date(2024, 3, 5, 12, 0, 0, DateTimeKind.Utc)
        Dim air = airUtc.ToLocalTime

        Assert.Equal($"Show {air:yyyy-MM-dd} made {Now:yyyy} <OCP_OTHER> end",
                     creator.QuickAndDirtyFormatDateTag("Show <OCP_AIRDATE:yyyy-MM-dd> made <ocp_currentdate:yyyy> <OCP_OTHER> end", airUtc))
        Dim shortDate = air.ToString(Globalization.CultureInfo.CurrentUICulture.DateTimeFormat.ShortDatePattern)
        Assert.Equal($"{shortDate}.mp3", creator.QuickAndDirtyFormatDateTag("<OCP_AIRDATE>.mp3", airUtc))
        Assert.Equal("plain.mp3", creator.QuickAndDirtyFormatDateTag("plain.mp3", airUtc))
    End Sub

End Class
