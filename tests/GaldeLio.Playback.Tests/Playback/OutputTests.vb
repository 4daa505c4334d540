Imports System.Reflection
Imports System.Windows.Forms
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.My

''' <summary>
''' 006's audio output: the device chosen in Options and at start-up. Off
''' Windows the only device is the NAudio.Wasapi stand-in's "Software output". The windows run on the views' thread.
''' </summary>
<Collection("Playback")>
Public Class OutputTests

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

    <Fact>
    Public Async Function OptionsWithNoLogOpenKeepTheStoredRollTimes() As Task
        ' Options lists the roll times from the open log's database. With no log open it lists none,
        ' and OK must not replace the saved times with that empty list.
        Dim saved As String = "<?xml version=""1.0""?><ArrayOfPrePostRollTime><PrePostRollTime><EventType>1</EventType><EventSubType>2</EventSubType><TimeTicks>50000000</TimeTicks></PrePostRollTime></ArrayOfPrePostRollTime>"
        Dim before As String = MySettings.Default.PrePostRollTimes
        MySettings.Default.PrePostRollTimes = saved
        Try
            Await PlaybackLog.OnUi(Function()
                                       MyProject.Application.AppMetrics = New ObjectWatcher(MyProject.Application)
                                       Using options As New frmOptions
                                           options.Show()
                                           options.cboDevice.SelectedIndex = 0
                                           options.cmdOK.PerformClick()
                                           Assert.Equal(DialogResult.OK, options.DialogResult)
                                       End Using
                                       Return Task.CompletedTask
                                   End Function)
            Assert.Equal(saved, MySettings.Default.PrePostRollTimes)
        Finally
            MySettings.Default.PrePostRollTimes = before
            MySettings.Default.Save()
        End Try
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

End Class
