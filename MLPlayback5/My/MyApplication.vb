Imports GaldeLio.Common5.Metrics
Imports Microsoft.Win32
Imports NAudio.CoreAudioApi

Namespace My

    ''' <summary>
    ''' The start: frmMain (the default instance that the forms and TimeView use) is the main form.
    ''' </summary>
    Partial Friend Class MyApplication

        ''' <summary>Shown from start-up until frmMain_Shown closes it.</summary>
        Public mfrmSplash As frmSplash

        ''' <summary>False locks the program to ForceCatalogueFile: no other server or catalogue can be chosen.</summary>
        Public Property CanChangeLoggingServer As Boolean = True
        Public Property ForceCatalogueFile As String = ""

        Public Property PreviewAudioPlaybackPermission As PlaybackPreviewAudioPermission = PlaybackPreviewAudioPermission.UserChoice
        Public Property PreviewAudioExportPermission As PlaybackPreviewAudioPermission = PlaybackPreviewAudioPermission.UserChoice

        ''' <summary>GDI objects made once by the controls, disposed at shutdown.</summary>
        Public ReadOnly Property Disposables As New List(Of IDisposable)
        Public Property AppMetrics As ObjectWatcher
        ''' <summary>The output device, from My.Settings.PlaybackDeviceId (or the default device); Nothing when there is none.</summary>
        Public Property MMDevice As MMDevice
        ''' <summary>The sample rate the readers deliver and the output client is opened with.</summary>
        Public Property PlaybackFrequency As Integer = 48000

        Public Sub New()
            MyBase.New(ApplicationServices.AuthenticationMode.Windows)
            IsSingleInstance = False
            EnableVisualStyles = True
            SaveMySettingsOnExit = True
            ShutdownStyle = ApplicationServices.ShutdownMode.AfterMainFormCloses
        End Sub

        Protected Overrides Sub OnCreateMainForm()
            MainForm = Global.GaldeLio.frmMain
        End Sub

        Protected Overrides Function OnInitialize(commandLineArgs As ObjectModel.ReadOnlyCollection(Of String)) As Boolean
            If My.Settings.UpgradeRequired Then
                My.Settings.Upgrade()
                My.Settings.UpgradeRequired = False
                My.Settings.Save()
            End If
            ___BRDebug.InitDebug("", commandLineArgs.ToList)
            AppMetrics = New ObjectWatcher(Me)
            mfrmSplash = New frmSplash With {.TopMost = True}
            mfrmSplash.Show()
            mfrmSplash.SetCurrentAction("Finding the audio output device...")
            LoadPlaybackDevice()
            mfrmSplash.SetCurrentAction("Loading...")
            Return MyBase.OnInitialize(commandLineArgs)
        End Function

        ''' <summary>
        ''' The device saved in the settings, else the default output device, whose ID is then saved. Where no device
        ''' can be had the ID stays blank, and frmMain says that playback is unavailable.
        ''' </summary>
        Private Sub LoadPlaybackDevice()
            Try
                Using devEnum As New MMDeviceEnumerator()
                    If Not String.IsNullOrWhiteSpace(My.Settings.PlaybackDeviceId) Then
                        Try
                            MMDevice = devEnum.GetDevice(My.Settings.PlaybackDeviceId)
                        Catch ex As Exception
                            MMDevice = Nothing
                        End Try
                    End If
                    If MMDevice Is Nothing OrElse MMDevice.State <> DeviceState.Active Then
                        MMDevice = devEnum.GetDefaultAudioEndpoint(DataFlow.Render, Role.Multimedia)
                    End If
                End Using
                My.Settings.PlaybackDeviceId = MMDevice.ID
            Catch ex As Exception
                MMDevice = Nothing
                My.Settings.PlaybackDeviceId = ""
                ___BRDebug.AppendException2(ex)
            End Try
        End Sub

        ''' <summary>
        ''' The preview-audio permissions set for this user (HKCU) or this machine (HKLM, which wins).
        ''' </summary>
        Public Sub LoadPreviewAudioRegistryOverrides()
            For Each hive In {Registry.CurrentUser, Registry.LocalMachine}
                Try
                    Using key = hive.OpenSubKey(AUDIO_PREVIEW_REGISTRY_KEY)
                        If key IsNot Nothing Then
                            PreviewAudioPlaybackPermission = CType(key.GetValue(AUDIO_PREVIEW_PLAYBACK_REGISTRY_VALUE, PreviewAudioPlaybackPermission), PlaybackPreviewAudioPermission)
                            PreviewAudioExportPermission = CType(key.GetValue(AUDIO_PREVIEW_EXPORT_REGISTRY_VALUE, PreviewAudioExportPermission), PlaybackPreviewAudioPermission)
                        End If
                    End Using
                Catch ex As Exception
                    ___BRDebug.AppendException2(ex)
                End Try
            Next
        End Sub

        Private Sub MyApplication_Shutdown(sender As Object, e As EventArgs) Handles Me.Shutdown
            For Each item In Disposables
                item.Dispose()
            Next
            Disposables.Clear()
        End Sub

    End Class

End Namespace
