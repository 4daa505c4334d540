Imports System.IO
Imports System.Net.Http
Imports GaldeLio.Common5
Imports GaldeLio.Publishing5
Imports GaldeLio.Publishing5.Mixcloud
Imports MixcloudApi

''' <summary>
''' MixcloudPublisher against the Mixcloud stand-in, set as 002's API and OAuth addresses.
''' </summary>
<Collection("Mixcloud stand-in")>
Public Class MixcloudPublisherTests
    Implements IDisposable

    Public Const ApiAddress As String = "http://127.0.0.1:18765/"

    Private ReadOnly mStorage As String = Path.Combine(Path.GetTempPath, "mixcloud-tests-" & Guid.NewGuid.ToString("N"))
    Private ReadOnly mServer As New MixcloudServer(18765, "Test Radio", False, mStorage)

    Public Sub New()
        PointAtStandIn()
        mServer.Start()
    End Sub

    ''' <summary>
    ''' Sets 002's address settings as a program's .config does (Mono reads none in a test domain).
    ''' </summary>
    Public Shared Sub PointAtStandIn()
        Dim settings = DirectCast(Type.GetType("GaldeLio.My.MySettings, GaldeLio.Publishing5").GetProperty("Default").GetValue(Nothing), Configuration.ApplicationSettingsBase)
        settings("MixcloudApiAddress") = ApiAddress
        settings("MixcloudOAuthAddress") = ApiAddress & "oauth/"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mServer.Dispose()
        Directory.Delete(mStorage, True)
    End Sub

    ''' <summary>A token from the stand-in's OAuth pages, as the sign-in window gets one.</summary>
    Public Shared Async Function SignInAsync() As Task(Of String)
        Using client As New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False})
            Dim redirect = Await client.GetAsync(ApiAddress & "oauth/authorize?client_id=c&redirect_uri=http://127.0.0.1/cb")
            Dim code = redirect.Headers.Location.ToString.Split({"code="}, StringSplitOptions.None)(1)
            Dim json = Await client.GetStringAsync(ApiAddress & $"oauth/access_token?client_id=c&client_secret=s&redirect_uri=http://127.0.0.1/cb&code={code}")
            Return Newtonsoft.Json.Linq.JObject.Parse(json)("access_token").ToString
        End Using
    End Function

    <Fact>
    Public Async Function ChecksTheTokenAndClearsABadOne() As Task
        Dim settings As New MixcloudSettings With {.AccessToken = Await SignInAsync()}
        Dim publisher As New MixcloudPublisher(settings) With {.SilentMode = True}

        Assert.True(Await publisher.CheckIsAuthorisedAsync(True))
        Assert.Equal("Test Radio", Await publisher.GetAccountNameFromTokenAsync())

        settings.AccessToken = "not-a-token"
        Assert.False(Await publisher.CheckIsAuthorisedAsync(True))
        Assert.False(settings.HasAuthenticationDetails)
        Dim ex = Await Assert.ThrowsAnyAsync(Of Exception)(Function() publisher.GetAccountNameFromTokenAsync())
        Assert.Contains("access token", ex.Message)
    End Function

    <Fact>
    Public Async Function PublishesAWavAsMp3WithItsDetails() As Task
        Dim publisher As New MixcloudPublisher(New MixcloudSettings With {.AccessToken = Await SignInAsync()}) With {.SilentMode = True, .Progress = New ProgressClass}
        Dim captions As New List(Of String)
        AddHandler publisher.Progress.CurrentActionCaptionChangedEvent, Sub(s, caption) captions.Add(caption)
        Dim upload As New MixcloudUpload With {.AudioFile = AudioTestFiles.AudioFile("pcm44m.wav"), .Name = "Drive <OCP_CURRENTDATE:yyyy-MM-dd>", .Description = "Afternoons"}
        upload.Tags.Add("drive")
        upload.Tags.Add("news")
        upload.Sections.Add(New MixcloudUploadSection With {.IsChapter = False, .ArtistName = "Band", .TrackTitle = "Song", .StartDate = Date.MinValue.AddSeconds(1)})
        upload.Sections.Add(New MixcloudUploadSection With {.ChapterName = "Opening"})
        Dim tempsBefore = Directory.GetFiles(Path.GetTempPath, "MixcloudTemp-*.mp3")

        Assert.True(Await publisher.PublishItemAsync(upload))

        Dim received = Assert.Single(mServer.Uploads)
        Assert.Equal($"Drive {Now:yyyy-MM-dd}", received.Fields("name"))
        Assert.Equal("Afternoons", received.Fields("description"))
        Assert.Equal("drive", received.Fields("tags-0-tag"))
        Assert.Equal("news", received.Fields("tags-1-tag"))
        Assert.Equal("Opening", received.Fields("sections-0-chapter"))
        Assert.Equal("0", received.Fields("sections-0-start_time"))
        Assert.Equal("Band", received.Fields("sections-1-artist"))
        Assert.Equal("Song", received.Fields("sections-1-song"))
        Assert.Equal("1", received.Fields("sections-1-start_time"))
        Assert.False(received.Fields.ContainsKey("unlisted"))
        Dim mp3 As New PSqAUDIOFILE2Lib.AudioFile2
        mp3.OpenFile(received.Files("mp3"))
        Try
            Assert.InRange(CDbl(mp3.Duration), AudioTestFiles.SineSeconds * 1000 - 100, AudioTestFiles.SineSeconds * 1000 + 150)
        Finally
            mp3.CloseFile()
        End Try
        Assert.Contains(captions, Function(c) c.EndsWith("(audio)"))
        Assert.Equal(100, publisher.Progress.CurrentActionProgress)
        Assert.Equal(tempsBefore, Directory.GetFiles(Path.GetTempPath, "MixcloudTemp-*.mp3"))
    End Function

    <Fact>
    Public Async Function AMissingAudioFileFailsValidation() As Task
        Dim publisher As New MixcloudPublisher(New MixcloudSettings With {.AccessToken = Await SignInAsync()}) With {.SilentMode = True}
        Dim upload As New MixcloudUpload With {.AudioFile = Path.Combine(mStorage, "none.wav"), .Name = "Nothing"}

        Dim ex = Await Assert.ThrowsAsync(Of ArgumentException)(Function() publisher.PublishItemAsync(upload))

        Assert.Contains("not found", ex.Message)
        Assert.Empty(mServer.Uploads)
    End Function

End Class
