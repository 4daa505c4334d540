Imports System.IO
Imports GaldeLio.Publishing5
Imports GaldeLio.Publishing5.Mixcloud

Public Class ListenAgainConfigurationTests
    Implements IDisposable

    Private ReadOnly mFolder As String = Path.Combine(Path.GetTempPath, "la-tests-" & Guid.NewGuid.ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(mFolder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(mFolder, True)
    End Sub

    <Fact>
    Public Sub La5WritesAndReadsBack()
        Dim file = Path.Combine(mFolder, "show.la5")
        Dim config As New ListenAgainConfiguration(file) With {
            .LogSourceType = ListenAgainConfiguration.LogSourceTypeEnum.Database,
            .LogSource = "Data Source=127.0.0.1;User ID=sa",
            .LogId = 7, .LogName = "Studio A",
            .StartTimeType = ListenAgainConfiguration.TimeEnum.Offset, .StartDayOffset = 2, .StartTime = New TimeSpan(9, 30, 0),
            .EndTimeType = ListenAgainConfiguration.TimeEnum.Custom, .EndDate = New Date(2024, 3, 5), .EndTime = New TimeSpan(10, 45, 15),
            .PublishType = ListenAgainConfiguration.PublishDestinationEnum.Ftp,
            .FtpDestination = "127.0.0.1/shows/<OCP_AIRDATE>.mp3", .FtpPort = 2121, .FtpPassiveMode = False,
            .FtpUsername = "user", .FtpPassword = "s3cret",
            .LogFile = Path.Combine(mFolder, "trace.txt"), .LogFileOnFailure = True, .CreateCueFile = True}

        config.Write()

        Assert.False(config.BeenEdited)
        Assert.DoesNotContain("s3cret", IO.File.ReadAllText(file))
        Dim back As New ListenAgainConfiguration(file)
        back.Read()
        Assert.False(back.IsVersion4File)
        Assert.False(back.BeenEdited)
        Assert.Equal(ListenAgainConfiguration.LogSourceTypeEnum.Database, back.LogSourceType)
        Assert.Equal(config.LogSource, back.LogSource)
        Assert.Equal(7, back.LogId)
        Assert.Equal("Studio A", back.LogName)
        Assert.Equal(ListenAgainConfiguration.TimeEnum.Offset, back.StartTimeType)
        Assert.Equal(2, back.StartDayOffset)
        Assert.Equal(New TimeSpan(9, 30, 0), back.StartTime)
        Assert.Equal(ListenAgainConfiguration.TimeEnum.Custom, back.EndTimeType)
        Assert.Equal(New Date(2024, 3, 5), back.EndDate.Date)
        Assert.Equal(New TimeSpan(10, 45, 15), back.EndTime)
        Assert.Equal(config.AudioFormat.ToString, back.AudioFormat.ToString)
        Assert.Equal(ListenAgainConfiguration.PublishDestinationEnum.Ftp, back.PublishType)
        Assert.Equal(config.FtpDestination, back.FtpDestination)
        Assert.Equal(2121, back.FtpPort)
        Assert.False(back.FtpPassiveMode)
        Assert.Equal("s3cret", back.FtpPassword)
        Assert.True(back.LogFileOnFailure)
        Assert.True(back.CreateCueFile)
    End Sub

    <Fact>
    Public Sub La5KeepsTheMixcloudItemUnderEitherTimeName()
        Dim file = Path.Combine(mFolder, "mix.la5")
        Dim upload As New MixcloudUpload With {.Name = "Breakfast <OCP_CURRENTDATE>", .Description = "Live", .IsProAccount = True}
        upload.Tags.Add("talk")
        upload.Tags.Add("news")
        upload.PublishTimeType = PublishTimeEnum.Unlisted
        Dim config As New ListenAgainConfiguration(file) With {.PublishType = ListenAgainConfiguration.PublishDestinationEnum.Mixcloud, .MixcloudAuthToken = "token-1", .PublishableItem = upload}

        config.Write()
        Dim back As New ListenAgainConfiguration(file)
        back.Read()

        Dim item = Assert.IsType(Of MixcloudUpload)(back.PublishableItem)
        Assert.Equal("Breakfast <OCP_CURRENTDATE>", item.Name)
        Assert.Equal({"talk", "news"}, item.Tags.ToArray)
        Assert.True(item.IsProAccount)
        Assert.Equal(PublishTimeEnum.KeepUnlisted, item.PublishTimeType)
        Assert.Equal("token-1", back.MixcloudAuthToken)
    End Sub

    <Fact>
    Public Sub LsaReadsTheVersion4KeysAndIsNeverOverwritten()
        Dim file = Path.Combine(mFolder, "old.lsa")
        IO.File.WriteAllText(file, String.Join(Environment.NewLine,
            "[TimeRange]", "Start=NOWDAY-3T06:15:00", "End=NowdayT07:00:30",
            "[Destination]", "Type=FILE", "Location=/srv/la/old.mp3", "FTPUsername=bob", "FTPPassword=pw", "FTPPassive=0", "FTPPort=2121",
            "[Logging]", "Filename=/tmp/old.txt", "ClearBeforeUse=1", "OnSuccess=1", "OnFail=0"))
        Dim config As New ListenAgainConfiguration(file)

        config.Read()

        Assert.True(config.IsVersion4File)
        Assert.Equal(ListenAgainConfiguration.TimeEnum.Offset, config.StartTimeType)
        Assert.Equal(3, config.StartDayOffset)
        Assert.Equal(New TimeSpan(6, 15, 0), config.StartTime)
        Assert.Equal(ListenAgainConfiguration.TimeEnum.Today, config.EndTimeType)
        Assert.Equal(New TimeSpan(7, 0, 30), config.EndTime)
        Assert.Equal(ListenAgainConfiguration.PublishDestinationEnum.File, config.PublishType)
        Assert.Equal("/srv/la/old.mp3", config.FileDestination)
        Assert.Equal("pw", config.FtpPassword)
        Assert.False(config.FtpPassiveMode)
        Assert.Equal(2121, config.FtpPort)
        Assert.True(config.ClearLogFile)
        Assert.True(config.LogFileOnSuccess)
        Assert.Throws(Of ArgumentException)(Sub() config.Write())
    End Sub

    <Fact>
    Public Sub OtherFilesAreRefused()
        Dim file = Path.Combine(mFolder, "notes.txt")
        IO.File.WriteAllText(file, "x")
        Assert.Throws(Of FormatException)(Sub() Call New ListenAgainConfiguration(file).Read())
        Dim la5 = Path.Combine(mFolder, "other.la5")
        IO.File.WriteAllText(la5, "<other/>")
        Assert.Throws(Of FormatException)(Sub() Call New ListenAgainConfiguration(la5).Read())
    End Sub

    <Fact>
    Public Sub ActualTimesFollowEachTimeType()
        Dim config As New ListenAgainConfiguration With {.StartTime = New TimeSpan(10, 15, 30), .EndTime = New TimeSpan(23, 0, 0)}

        config.StartTimeType = ListenAgainConfiguration.TimeEnum.Today
        Assert.Equal(Date.Today.Add(config.StartTime).ToUniversalTime, config.ActualStartTimeUtc)

        config.StartTimeType = ListenAgainConfiguration.TimeEnum.Offset
        config.StartDayOffset = 3
        Assert.Equal(Date.Today.AddDays(-3).Add(config.StartTime).ToUniversalTime, config.ActualStartTimeUtc)

        config.StartTimeType = ListenAgainConfiguration.TimeEnum.Custom
        config.StartDate = New Date(2024, 2, 29, 17, 0, 0)
        Assert.Equal(New Date(2024, 2, 29, 10, 15, 30).ToUniversalTime, config.ActualStartTimeUtc)

        config.EndTimeType = ListenAgainConfiguration.TimeEnum.Offset
        config.EndDayOffset = 1
        Assert.Equal(Date.Today.AddDays(-1).AddHours(23).ToUniversalTime, config.ActualEndTimeUtc)
        config.EndTimeType = ListenAgainConfiguration.TimeEnum.Custom
        config.EndDate = New Date(2024, 3, 1)
        Assert.Equal(New Date(2024, 3, 1, 23, 0, 0).ToUniversalTime, config.ActualEndTimeUtc)
    End Sub

    <Fact>
    Public Sub TraceLinesFollowTheOutcomeFlags()
        Dim trace = Path.Combine(mFolder, "sub", "trace.txt")
        Dim config As New ListenAgainConfiguration With {.LogFile = trace, .LogFileOnSuccess = True, .LogFileOnFailure = False}

        config.AddToLogFile("made it", False)
        config.AddToLogFile("broke", True)

        Dim text = IO.File.ReadAllText(trace)
        Assert.Contains("made it", text)
        Assert.DoesNotContain("broke", text)
    End Sub

End Class
