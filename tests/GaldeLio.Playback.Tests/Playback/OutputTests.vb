Imports System.Reflection
Imports System.Windows.Forms
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.My

''' <summary>
''' 006's audio output: the device chosen in Options and at start-up, and playback behind the licence check. Off
''' Windows the only device is the NAudio.Wasapi stand-in's "Software output". The windows run on the views' thread.
''' </summary>
<Collection("Playback")>
Public Class OutputTests
    Implements IClassFixture(Of PlaybackLog)

    Private ReadOnly mLog As PlaybackLog

    Public Sub New(log As PlaybackLog)
        mLog = log
    End Sub

    <Fact>
    Public Async Function OptionsListsTheOutputDeviceAndSavesTheChoice() As Task
        MySettings.Default.PlaybackDeviceId = ""
        Dim device As NAudio.CoreAudioApi.MMDevice = Nothing
        Dim result As DialogResult
        Await PlaybackLog.OnUi(Function()
                                   ' My.Application is one object per thread: this is the one the window sees.
                                   MyProject.Application.AppMetrics = New ObjectWatcher(MyProject.Application)
                                   Using options As New frmOptions
                                       options.Show()
                                       device = Assert.Single(options.cboDevice.Items.Cast(Of NAudio.CoreAudioApi.MMDevice))
                                       Assert.Equal("Software output", options.cboDevice.GetItemText(device))
                                       options.cboDevice.SelectedItem = device
                                       options.cmdOK.PerformClick()
                                       result = options.DialogResult
                                   End Using
                                   Assert.Same(device, MyProject.Application.MMDevice)
                                   Return Task.CompletedTask
                               End Function)
        Assert.Equal(DialogResult.OK, result)
        Assert.Equal(device.ID, MySettings.Default.PlaybackDeviceId)
    End Function

    <Theory>
    <InlineData("")>
    <InlineData("{0.0.0.00000000}.{a device since unplugged}")>
    Public Sub StartupTakesTheDefaultOutputWhenTheSavedOneCannotBeHad(saved As String)
        MySettings.Default.PlaybackDeviceId = saved
        MyProject.Application.MMDevice = Nothing
        GetType(MyApplication).GetMethod("LoadPlaybackDevice", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(MyProject.Application, Nothing)
        Assert.Equal("Software output", MyProject.Application.MMDevice.FriendlyName)
        Assert.Equal(MyProject.Application.MMDevice.ID, MySettings.Default.PlaybackDeviceId)
    End Sub

    <Fact>
    Public Async Function WithNoLicenceRowPlayIsRefusedAndSaysSo() As Task
        Await PlaybackLog.OnUi(Async Function()
                                   Dim view = PlaybackLog.NewView()
                                   Await mLog.OpenAsync(view)
                                   view.Init()
                                   view.CursorPosition = mLog.Day.AddHours(9.5)
                                   Dim messages As New List(Of String)
                                   Using timer As New Timer With {.Interval = 50}
                                       AddHandler timer.Tick, Sub() messages.AddRange(ExportLog.CloseMessageBoxes())
                                       timer.Start()
                                       Assert.Equal(IPlaybackEngine.EngineReturnCodeEnum.NoLicense, CType(view.Play(), IPlaybackEngine.EngineReturnCodeEnum))
                                   End Using
                                   Assert.Contains("no valid License", Assert.Single(messages))
                                   Assert.Equal(UIViewModel.PlayStateEnum.Stopped, view.PlayState)
                                   Assert.True(view.CanPlay)
                               End Function)
    End Function

End Class
