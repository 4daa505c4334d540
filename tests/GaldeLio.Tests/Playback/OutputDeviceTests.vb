Imports System.Reflection
Imports System.Windows.Forms
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.My

''' <summary>
''' 006's choice of the audio output device, in Options and at start-up. Off Windows the only device is the
''' NAudio.Wasapi stand-in's "Software output".
''' </summary>
<Collection("006 settings")>
Public Class OutputDeviceTests

    <Fact>
    Public Sub OptionsListsTheOutputDeviceAndSavesTheChoice()
        MySettings.Default.PlaybackDeviceId = ""
        MyProject.Application.AppMetrics = New ObjectWatcher(MyProject.Application)
        Dim device As NAudio.CoreAudioApi.MMDevice
        Using options As New frmOptions
            options.Show()
            device = Assert.Single(options.cboDevice.Items.Cast(Of NAudio.CoreAudioApi.MMDevice))
            Assert.Equal("Software output", options.cboDevice.GetItemText(device))
            options.cboDevice.SelectedItem = device
            options.cmdOK.PerformClick()
            Assert.Equal(DialogResult.OK, options.DialogResult)
        End Using
        Assert.Equal(device.ID, MySettings.Default.PlaybackDeviceId)
        Assert.Same(device, MyProject.Application.MMDevice)
    End Sub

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
