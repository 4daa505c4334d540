' Holds the full configuration of one logged audio stream and fills it from SQL Server. Load works
' in up to three independent stages, chosen by flags, always in this order: the row in the Log
' table, the per-log key/value settings fetched through SQLDatabase, and the hardware connections.
' After a successful load it calls Validate to pull paths and numbers into legal ranges. The
' shared functions each take a running configuration and a newly loaded one and report whether one
' group of settings differs, while RequiresRestart and the = operator compare wider sets of
' fields. The only state is the property values, plus ConnectionStr and LastError, which record
' the last Load's input and failure.
Imports GaldeLio.HardwareServiceCore5
Imports System.Data.SqlClient

''' <summary>
''' Plain mutable settings object. Every property has an initial value, so a Stream can be used
''' before or without Load, and most of these values match the fallbacks Load passes for missing
''' data.
''' </summary>
Public Class Stream
    ' Properties
    Private _ID As Integer
    Public Property ID As Integer
        Get
            Return _ID
        End Get
        Set(ByVal Value As Integer)
            _ID = Value
        End Set
    End Property

    ''' <summary>
    ''' Read from the Log row. SafeItem is given a freshly generated GUID as the fallback, so
    ''' whenever that fallback is used, each load produces a different GUID.
    ''' </summary>
    Private _GUID As String
    Public Property GUID As String
        Get
            Return _GUID
        End Get
        Set(ByVal Value As String)
            _GUID = Value
        End Set
    End Property

    ''' <summary>
    ''' Name comes from the Log row, with "&lt;Untitled&gt;" as its fallback. Description comes from
    ''' the General.Description setting.
    ''' </summary>
    Property Name As String = ""
    Property Description As String = ""

    ''' <summary>
    ''' Validate guarantees that this ends with a directory separator.
    ''' </summary>
    Private _RootDirectory As String = ""
    Public Property RootDirectory As String
        Get
            Return _RootDirectory
        End Get
        Set(ByVal Value As String)
            _RootDirectory = Value
        End Set
    End Property

    ''' <summary>
    ''' Loaded from the SharePath column of the Log row.
    ''' </summary>
    Private _ClientPath As String = ""
    Public Property ClientPath As String
        Get
            Return _ClientPath
        End Get
        Set(ByVal Value As String)
            _ClientPath = Value
        End Set
    End Property

    ''' <summary>
    ''' Starts True, and Load overwrites it from General.Autostart with True as the fallback.
    ''' </summary>
    Private _AutoStart As Boolean = True
    Public Property AutoStart As Boolean
        Get
            Return _AutoStart
        End Get
        Set(ByVal Value As Boolean)
            _AutoStart = Value
        End Set
    End Property

    ''' <summary>
    ''' Load uses Default when the stored format is missing or not accepted. Its Frequency is the
    ''' only part the restart checks look at.
    ''' </summary>
    Private _ProductionFormat As LoggingAudioFormat = LoggingAudioFormat.Default
    Public Property ProductionFormat As LoggingAudioFormat
        Get
            Return _ProductionFormat
        End Get
        Set(ByVal Value As LoggingAudioFormat)
            _ProductionFormat = Value
        End Set
    End Property

    ''' <summary>
    ''' The initial value is Opus, stereo, 44100 Hz, 16-bit, 128 kbps. A load of other settings
    ''' replaces it, and the fallback used there is Default, not this value.
    ''' </summary>
    Private _StandardFormat As LoggingAudioFormat = New LoggingAudioFormat(LoggingAudioFormat.FileFormat.OPUS, LoggingAudioFormat.AudioChannels.Stereo, LoggingAudioFormat.AudioFrequency.Hz44100, LoggingAudioFormat.AudioBitsPerSample.br16Bit, LoggingAudioFormat.AudioBitRate.Kbps_128)
    Public Property StandardFormat As LoggingAudioFormat
        Get
            Return _StandardFormat
        End Get
        Set(ByVal Value As LoggingAudioFormat)
            _StandardFormat = Value
        End Set
    End Property

    Private _ArchiveFormat As LoggingAudioFormat = LoggingAudioFormat.Default
    Public Property ArchiveFormat As LoggingAudioFormat
        Get
            Return _ArchiveFormat
        End Get
        Set(ByVal Value As LoggingAudioFormat)
            _ArchiveFormat = Value
        End Set
    End Property

    ''' <summary>
    ''' The only format whose fallback in Load is DefaultPreviewFormat rather than Default.
    ''' </summary>
    Private _PreviewFormat As LoggingAudioFormat = LoggingAudioFormat.DefaultPreviewFormat
    Public Property PreviewFormat As LoggingAudioFormat
        Get
            Return _PreviewFormat
        End Get
        Set(ByVal Value As LoggingAudioFormat)
            _PreviewFormat = Value
        End Set
    End Property

    Private _CreatePreviews As Boolean
    Public Property CreatePreviews As Boolean
        Get
            Return _CreatePreviews
        End Get
        Set(ByVal Value As Boolean)
            _CreatePreviews = Value
        End Set
    End Property

    ''' <summary>
    ''' 336 hours is two weeks. Validate bounds it with ToRange limits 0 and 240000.
    ''' </summary>
    Private _StandardiseAfterHours As Integer = 336
    Public Property StandardiseAfterHours As Integer
        Get
            Return _StandardiseAfterHours
        End Get
        Set(ByVal Value As Integer)
            _StandardiseAfterHours = Value
        End Set
    End Property

    ''' <summary>
    ''' Validate bounds it with ToRange limits 0 and 480000.
    ''' </summary>
    Private _ArchiveAfterHours As Integer = 0
    Public Property ArchiveAfterHours As Integer
        Get
            Return _ArchiveAfterHours
        End Get
        Set(ByVal Value As Integer)
            _ArchiveAfterHours = Value
        End Set
    End Property

    ''' <summary>
    ''' 1008 hours is six weeks. Validate bounds it with ToRange limits 0 and 720000.
    ''' </summary>
    Private _DeleteAfterHours As Integer = 1008
    Public Property DeleteAfterHours As Integer
        Get
            Return _DeleteAfterHours
        End Get
        Set(ByVal Value As Integer)
            _DeleteAfterHours = Value
        End Set
    End Property

    ''' <summary>
    ''' Validate passes the numeric value through ToRange with limits 1 and 2. Load reads
    ''' MetadataFormat only when this is not Soundcard.
    ''' </summary>
    Private _StreamType As LoggingAudioFormat.StreamType = LoggingAudioFormat.StreamType.Soundcard
    Public Property StreamType As LoggingAudioFormat.StreamType
        Get
            Return _StreamType
        End Get
        Set(ByVal Value As LoggingAudioFormat.StreamType)
            _StreamType = Value
        End Set
    End Property

    Private _DeviceIDOrURL As String = ""
    Public Property DeviceIDOrURL As String
        Get
            Return _DeviceIDOrURL
        End Get
        Set(ByVal Value As String)
            _DeviceIDOrURL = Value
        End Set
    End Property

    ''' <summary>
    ''' Validate bounds the numeric value with limits 1 and 3. Load's fallback for the Channels
    ''' column is 3.
    ''' </summary>
    Private _AudioChannels As LogChannels = LogChannels.Both
    Public Property AudioChannels As LogChannels
        Get
            Return _AudioChannels
        End Get
        Set(ByVal Value As LogChannels)
            _AudioChannels = Value
        End Set
    End Property

    Private _AudioFrequencyDeprecated As Integer = 44100
    Public Property AudioFrequencyDeprecated As Integer
        Get
            Return _AudioFrequencyDeprecated
        End Get
        Set(ByVal Value As Integer)
            _AudioFrequencyDeprecated = Value
        End Set
    End Property

    Private _OnlyLogMetadataOnChange As Boolean = False
    Public Property OnlyLogMetadataOnChange As Boolean
        Get
            Return _OnlyLogMetadataOnChange
        End Get
        Set(ByVal Value As Boolean)
            _OnlyLogMetadataOnChange = Value
        End Set
    End Property

    Private _CaptureMetadata As Boolean = False
    Public Property CaptureMetadata As Boolean
        Get
            Return _CaptureMetadata
        End Get
        Set(ByVal Value As Boolean)
            _CaptureMetadata = Value
        End Set
    End Property

    ''' <summary>
    ''' Load keeps this empty for soundcard streams, whatever the column holds.
    ''' </summary>
    Private _MetadataFormat As String = ""
    Public Property MetadataFormat As String
        Get
            Return _MetadataFormat
        End Get
        Set(ByVal Value As String)
            _MetadataFormat = Value
        End Set
    End Property

    ''' <summary>
    ''' Not checked by any of the shared comparison functions or by the = operator.
    ''' </summary>
    Private _MetadataFields As String = ""
    Public Property MetadataFields As String
        Get
            Return _MetadataFields
        End Get
        Set(ByVal Value As String)
            _MetadataFields = Value
        End Set
    End Property

    ''' <summary>
    ''' Stays Nothing until Load runs with bLoadHardware. HardwareChanged reads Hardware.Connections
    ''' from both streams it is given.
    ''' </summary>
    Private _Hardware As Connections
    Public Property Hardware As Connections
        Get
            Return _Hardware
        End Get
        Set(ByVal Value As Connections)
            _Hardware = Value
        End Set
    End Property

    Private _EnableSilenceDetector As Boolean = False
    Public Property EnableSilenceDetector As Boolean
        Get
            Return _EnableSilenceDetector
        End Get
        Set(ByVal value As Boolean)
            _EnableSilenceDetector = value
        End Set
    End Property


    ''' <summary>
    ''' Load and Validate both pass this through ToRange with limits 1 and 999. The same applies to
    ''' SilenceEndTriggerSec below.
    ''' </summary>
    Private _SilenceStartTriggerSec As Integer = 10
    Public Property SilenceStartTriggerSec As Integer
        Get
            Return _SilenceStartTriggerSec
        End Get
        Set(ByVal value As Integer)
            _SilenceStartTriggerSec = value
        End Set
    End Property


    Private _SilenceEndTriggerSec As Integer = 2
    Public Property SilenceEndTriggerSec As Integer
        Get
            Return _SilenceEndTriggerSec
        End Get
        Set(ByVal value As Integer)
            _SilenceEndTriggerSec = value
        End Set
    End Property


    ''' <summary>
    ''' Loaded from SilenceDetector.Threshold without bounds. Validate then applies ToRange limits 1
    ''' and 100.
    ''' </summary>
    Private _SilenceVolumePercent As Integer = 10
    Public Property SilenceVolumePercent As Integer
        Get
            Return _SilenceVolumePercent
        End Get
        Set(ByVal value As Integer)
            _SilenceVolumePercent = value
        End Set
    End Property


    ''' <summary>
    ''' Load applies ToRange limits 1 and 3 with a fallback of 3. Validate does not touch it.
    ''' </summary>
    Private _SilenceDetectorChannels As Integer = 3
    Public Property SilenceDetectorChannels As Integer
        Get
            Return _SilenceDetectorChannels
        End Get
        Set(ByVal Value As Integer)
            _SilenceDetectorChannels = Value
        End Set
    End Property


    Private _PulseHardwareLine As Boolean = False
    Public Property PulseHardwareLine As Boolean
        Get
            Return _PulseHardwareLine
        End Get
        Set(ByVal Value As Boolean)
            _PulseHardwareLine = Value
        End Set
    End Property


    ''' <summary>
    ''' -1 is both the initial value and Load's fallback. The same holds for the device and line IDs
    ''' below.
    ''' </summary>
    Private _PulseHardwareServerId As Integer = -1
    Public Property PulseHardwareServerId As Integer
        Get
            Return _PulseHardwareServerId
        End Get
        Set(ByVal Value As Integer)
            _PulseHardwareServerId = Value
        End Set
    End Property


    Private _PulseDeviceId As Integer = -1
    Public Property PulseDeviceId As Integer
        Get
            Return _PulseDeviceId
        End Get
        Set(ByVal Value As Integer)
            _PulseDeviceId = Value
        End Set
    End Property


    Private _PulseHardwareLineId As Integer = -1
    Public Property PulseHardwareLineId As Integer
        Get
            Return _PulseHardwareLineId
        End Get
        Set(ByVal Value As Integer)
            _PulseHardwareLineId = Value
        End Set
    End Property


    ''' <summary>
    ''' "(not set)" is both the initial value and Load's fallback. The same holds for the line and
    ''' device names below.
    ''' </summary>
    Private _PulseHardwareServerName As String = "(not set)"
    Public Property PulseHardwareServerName As String
        Get
            Return _PulseHardwareServerName
        End Get
        Set(ByVal Value As String)
            _PulseHardwareServerName = Value
        End Set
    End Property


    Private _PulseHardwareLineName As String = "(not set)"
    Public Property PulseHardwareLineName As String
        Get
            Return _PulseHardwareLineName
        End Get
        Set(ByVal Value As String)
            _PulseHardwareLineName = Value
        End Set
    End Property


    Private _PulseDeviceName As String = "(not set)"
    Public Property PulseDeviceName As String
        Get
            Return _PulseDeviceName
        End Get
        Set(ByVal Value As String)
            _PulseDeviceName = Value
        End Set
    End Property


    ''' <summary>
    ''' Loaded from the SilenceDetector.PulseSeconds key. Validate applies ToRange limits 1 and 60.
    ''' </summary>
    Private _PulseHardwareSs As Integer = 10
    Public Property PulseHardwareSs As Integer
        Get
            Return _PulseHardwareSs
        End Get
        Set(ByVal Value As Integer)
            _PulseHardwareSs = Value
        End Set
    End Property


    Private _SilenceAlarmSendEmail As Boolean = False
    Public Property SilenceAlarmSendEmail As Boolean
        Get
            Return _SilenceAlarmSendEmail
        End Get
        Set(ByVal Value As Boolean)
            _SilenceAlarmSendEmail = Value
        End Set
    End Property


    Private _SilenceAlarmSendEmailTo As String = ""
    Public Property SilenceAlarmSendEmailTo As String
        Get
            Return _SilenceAlarmSendEmailTo
        End Get
        Set(ByVal Value As String)
            _SilenceAlarmSendEmailTo = Value
        End Set
    End Property


    Private _SilenceSendAdminEmail As Boolean = False
    Public Property SilenceSendAdminEmail As Boolean
        Get
            Return _SilenceSendAdminEmail
        End Get
        Set(ByVal Value As Boolean)
            _SilenceSendAdminEmail = Value
        End Set
    End Property

    Private _DABEnabled As Boolean = False
    Public Property DABEnabled As Boolean
        Get
            Return _DABEnabled
        End Get
        Set(ByVal Value As Boolean)
            _DABEnabled = Value
        End Set
    End Property

    Private _DABServiceName As String = ""
    Public Property DABServiceName As String
        Get
            Return _DABServiceName
        End Get
        Set(ByVal Value As String)
            _DABServiceName = Value
        End Set
    End Property

    ''' <summary>
    ''' Holds the decrypted password after Load. If decryption throws, the value it had before the
    ''' call stays.
    ''' </summary>
    Private _DABServicePass As String = ""
    Public Property DABServicePass As String
        Get
            Return _DABServicePass
        End Get
        Set(ByVal Value As String)
            _DABServicePass = Value
        End Set
    End Property

    Private _DABPort As Integer = 0
    Public Property DABPort As Integer
        Get
            Return _DABPort
        End Get
        Set(ByVal Value As Integer)
            _DABPort = Value
        End Set
    End Property

    Private _DABPassThruEnabled As Boolean
    Public Property DABPassThruEnabled As Boolean
        Get
            Return _DABPassThruEnabled
        End Get
        Set(ByVal Value As Boolean)
            _DABPassThruEnabled = Value
        End Set
    End Property

    Private _DABPassThruAddress As String = ""
    Public Property DABPassThruAddress As String
        Get
            Return _DABPassThruAddress
        End Get
        Set(ByVal Value As String)
            _DABPassThruAddress = Value
        End Set
    End Property

    Private _DABPassThruPort As Integer = 0
    Public Property DABPassThruPort As Integer
        Get
            Return _DABPassThruPort
        End Get
        Set(ByVal Value As Integer)
            _DABPassThruPort = Value
        End Set
    End Property

    Private _DABPassThruServiceName As String = ""
    Public Property DABPassThruServiceName As String
        Get
            Return _DABPassThruServiceName
        End Get
        Set(ByVal Value As String)
            _DABPassThruServiceName = Value
        End Set
    End Property

    Private _DABPassThruServicePass As String = ""
    Public Property DABPassThruServicePass As String
        Get
            Return _DABPassThruServicePass
        End Get
        Set(ByVal Value As String)
            _DABPassThruServicePass = Value
        End Set
    End Property

    Private _DABSendLateEmail As Boolean
    Public Property DABSendLateEmail As Boolean
        Get
            Return _DABSendLateEmail
        End Get
        Set(ByVal Value As Boolean)
            _DABSendLateEmail = Value
        End Set
    End Property

    ''' <summary>
    ''' Twenty minutes initially. Load sets it from Email.LateDabUpdateFrequencyMins.
    ''' </summary>
    Private _DABEmailFrequency As TimeSpan = TimeSpan.FromMinutes(20)
    Public Property DABEmailFrequency As TimeSpan
        Get
            Return _DABEmailFrequency
        End Get
        Set(ByVal Value As TimeSpan)
            _DABEmailFrequency = Value
        End Set
    End Property

    Private _CaptureTweets As Boolean = False
    Public Property CaptureTweets As Boolean
        Get
            Return _CaptureTweets
        End Get
        Set(ByVal Value As Boolean)
            _CaptureTweets = Value
        End Set
    End Property

    Private _CaptureTwitterAccounts As String = ""
    Public Property CaptureTwitterAccounts As String
        Get
            Return _CaptureTwitterAccounts
        End Get
        Set(ByVal Value As String)
            _CaptureTwitterAccounts = Value
        End Set
    End Property

    ''' <summary>
    ''' Copied from Load's ConnStr, but only when at least one stage is requested.
    ''' </summary>
    Private _ConnectionStr As String = ""
    Public Property ConnectionStr As String
        Get
            Return _ConnectionStr
        End Get
        Set(ByVal Value As String)
            _ConnectionStr = Value
        End Set
    End Property

    ''' <summary>
    ''' Empty after a successful Load or a not-found result. Otherwise it holds the last exception
    ''' message.
    ''' </summary>
    Private _LastError As String = ""
    Public Property LastError As String
        Get
            Return _LastError
        End Get
        Set(value As String)
            _LastError = value
        End Set
    End Property

    Private _EpgImportEnabled As Boolean
    Public Property EpgImportEnabled As Boolean
        Get
            Return _EpgImportEnabled
        End Get
        Set(value As Boolean)
            _EpgImportEnabled = value
        End Set
    End Property

    ''' <summary>
    ''' 9051 lasts only until other settings are loaded, because a missing EPG.Port key then yields
    ''' 0.
    ''' </summary>
    Private _EpgPort As Integer = 9051
    Public Property EpgPort As Integer
        Get
            Return _EpgPort
        End Get
        Set(value As Integer)
            _EpgPort = value
        End Set
    End Property

    Private _EpgSendLateEmail As Boolean
    Public Property EpgSendLateEmail As Boolean
        Get
            Return _EpgSendLateEmail
        End Get
        Set(value As Boolean)
            _EpgSendLateEmail = value
        End Set
    End Property


    ''' <summary>
    ''' Load applies ToRange limits 1 and 1440.
    ''' </summary>
    Private _EpgLateEmailMins As Integer = 120
    Public Property EpgLateEmailMins As Integer
        Get
            Return _EpgLateEmailMins
        End Get
        Set(value As Integer)
            _EpgLateEmailMins = value
        End Set
    End Property

    Private _ImportNowPlaying As Boolean
    Public Property ImportNowPlaying As Boolean
        Get
            Return _ImportNowPlaying
        End Get
        Set(value As Boolean)
            _ImportNowPlaying = value
        End Set
    End Property

    ''' <summary>
    ''' Load resets this to 0, and also turns ImportNowPlaying off, when the stored port is outside
    ''' 0 to 65535.
    ''' </summary>
    Private _NowPlayingPort As Integer
    Public Property NowPlayingPort As Integer
        Get
            Return _NowPlayingPort
        End Get
        Set(value As Integer)
            _NowPlayingPort = value
        End Set
    End Property

    ''' <summary>
    ''' Returns True when all requested stages finish, or when no stage is requested. Returns False
    ''' when the Log row is missing (main stage only), or when any exception occurs, in which case
    ''' the message goes into LastError. A skipped stage leaves its properties with whatever the
    ''' object already held. Neither ByRef argument is reassigned.
    ''' </summary>
    Public Function Load(ByRef ConnStr As String, ByRef LogId As Integer, bLoadMainSettings As Boolean, bLoadOtherSettings As Boolean, bLoadHardware As Boolean) As Boolean
        Dim bResult As Boolean
        ' Updates this class with settings for the specified log
        ' Returns true if this log exists, false if not found.
        Debug.EnterMethod()
        ' Cleared first, so LastError reflects only this call. The not-found path returns False
        ' with LastError still empty.
        LastError = ""
        ' Assume OK until a check fails...
        bResult = True
        ' Guard...
        If Not bLoadMainSettings AndAlso Not bLoadOtherSettings AndAlso Not bLoadHardware Then
            Debug.ExitMethod()
            Return bResult
        End If

        ' Recorded before the connection opens, so these values hold the request even if the load
        ' then fails.
        ConnectionStr = ConnStr
        Me.ID = LogId

        Dim SelectStr As String
        Dim reader As SqlDataReader

        Try
            ' The connection is disposed on every exit from this block, including the early
            ' not-found return and exceptions. The hardware stage reuses it while it is still
            ' open.
            Using DbConn As New SqlConnection(ConnStr)
                DbConn.Open()

                ' First, load log specific settings
                If (bLoadMainSettings) Then
                    ' The USE prefix switches to the MyriadLogging database within the same batch,
                    ' so the connection string's initial database does not decide where this query
                    ' runs.
                    SelectStr = "USE MyriadLogging;SELECT * FROM [Log] WHERE ID = @ID"
                    Using cmd As New SqlCommand(SelectStr, DbConn)
                        ' The ID is sent as a parameter rather than being concatenated into the
                        ' SQL text.
                        cmd.Parameters.AddWithValue("@ID", LogId)
                        Using dataReader As SqlDataReader = cmd.ExecuteReader
                            ' reader is only an alias here, because the Using block owns the
                            ' disposal of dataReader.
                            reader = dataReader
                            If reader.Read Then
                                Me.Name = SafeItem(reader, "Name", "<Untitled>")
                                Me.GUID = SafeItem(reader, "GUID", System.Guid.NewGuid.ToString)
                                ' Val followed by CInt turns the column into a whole number.
                                ' Validate later bounds StreamType with limits 1 and 2.
                                Me.StreamType = CInt(Val(SafeItem(reader, "StreamType", 1))) '1 = soundcard, 2=iradio stream
                                Me.DeviceIDOrURL = SafeItem(reader, "DeviceIDOrURL", "")
                                Me.AudioChannels = CInt(Val(SafeItem(reader, "Channels", 3)))
                                ' 168 * 2 is 336 hours, which matches the field's initial value.
                                ' Likewise, 168 * 6 below is 1008 hours.
                                Me.StandardiseAfterHours = CInt(Val(SafeItem(reader, "StandardiseAfterHours", 168 * 2)))
                                Me.ArchiveAfterHours = CInt(Val(SafeItem(reader, "ArchiveAfterHours", 0)))
                                Me.DeleteAfterHours = CInt(Val(SafeItem(reader, "DeleteAfterHours", 168 * 6)))
                                Me.RootDirectory = SafeItem(reader, "RootDirectory", "")
                                Me.ClientPath = SafeItem(reader, "SharePath", "")

                                ' Metadata format will only exist for iradio streams
                                If StreamType = LoggingAudioFormat.StreamType.Soundcard Then
                                    MetadataFormat = ""
                                Else
                                    MetadataFormat = SafeItem(reader, "MetadataFormat", "")
                                End If

                            Else
                                ' No row exists for this ID, so the remaining stages are skipped
                                ' and Load returns False.
                                bResult = False
                            End If
                            reader = Nothing
                        End Using
                    End Using
                    ' Returns from inside the Using block, so the connection is still disposed.
                    ' Validate does not run on this path.
                    If Not bResult Then
                        Debug.ExitMethod("Log with ID " & LogId & " not found")
                        Return bResult
                    End If
                End If

                'Instantiate the database connection only if required subsequently
                Dim oDB As SQLDatabase = Nothing
                ' SQLDatabase is created only for the later stages. When only the main stage runs,
                ' oDB stays Nothing and is never used.
                If bLoadOtherSettings Or bLoadHardware Then
                    oDB = New SQLDatabase(ConnStr)
                End If

                ' Load all other settings if required
                If bLoadOtherSettings Then
                    With oDB

                        ' All settings for the log are fetched once into a dictionary. Each
                        ' GetDictionarySetting call below looks up one key in it and supplies a
                        ' fallback value.
                        Dim SettingsDictionary As Dictionary(Of String, String) = .GetLogSettings(ID)

                        Description = .GetDictionarySetting(SettingsDictionary, "General.Description", "")
                        Dim AudioSetting As String = .GetDictionarySetting(SettingsDictionary, "Audio.ProductionFormat", "")
                        ' Every format follows the same pattern: parse the stored string, then
                        ' fall back when FromString yields Nothing or when the parsed Format is
                        ' neither in 1 to 3 nor OPUS.
                        Me.ProductionFormat = LoggingAudioFormat.FromString(AudioSetting)
                        If (Me.ProductionFormat Is Nothing) Then
                            Me.ProductionFormat = LoggingAudioFormat.Default
                        Else
                            Select Case Me.ProductionFormat.Format
                                ' For example, a parsed Format of 2 is kept, while a Format of 5
                                ' that is not OPUS is replaced by LoggingAudioFormat.Default.
                                Case 1 To 3, LoggingAudioFormat.FileFormat.OPUS
                                    'Correct format, do nothing
                                Case Else
                                    Me.ProductionFormat = LoggingAudioFormat.Default
                            End Select
                        End If

                        AudioSetting = .GetDictionarySetting(SettingsDictionary, "Audio.StandardFormat", "")
                        ' A missing or rejected StandardFormat becomes LoggingAudioFormat.Default,
                        ' not the Opus value the field started with.
                        Me.StandardFormat = LoggingAudioFormat.FromString(AudioSetting)
                        If (Me.StandardFormat Is Nothing) Then
                            Me.StandardFormat = LoggingAudioFormat.Default
                        Else
                            Select Case Me.StandardFormat.Format
                                Case 1 To 3, LoggingAudioFormat.FileFormat.OPUS
                                    'Correct format, do nothing
                                Case Else
                                    Me.StandardFormat = LoggingAudioFormat.Default
                            End Select
                        End If

                        AudioSetting = .GetDictionarySetting(SettingsDictionary, "Audio.ArchiveFormat", "")
                        Me.ArchiveFormat = LoggingAudioFormat.FromString(AudioSetting)
                        If (Me.ArchiveFormat Is Nothing) Then
                            Me.ArchiveFormat = LoggingAudioFormat.Default
                        Else
                            Select Case Me.ArchiveFormat.Format
                                Case 1 To 3, LoggingAudioFormat.FileFormat.OPUS
                                    'Correct format, do nothing
                                Case Else
                                    Me.ArchiveFormat = LoggingAudioFormat.Default
                            End Select
                        End If

                        AudioSetting = .GetDictionarySetting(SettingsDictionary, "Audio.PreviewFormat", "")
                        ' In both failure cases PreviewFormat falls back to DefaultPreviewFormat,
                        ' unlike the other three formats.
                        Me.PreviewFormat = LoggingAudioFormat.FromString(AudioSetting)
                        If (Me.PreviewFormat Is Nothing) Then
                            Me.PreviewFormat = LoggingAudioFormat.DefaultPreviewFormat
                        Else
                            Select Case Me.PreviewFormat.Format
                                Case 1 To 3, LoggingAudioFormat.FileFormat.OPUS
                                    'Correct format, do nothing
                                Case Else
                                    Me.PreviewFormat = LoggingAudioFormat.DefaultPreviewFormat
                            End Select
                        End If

                        ' Val reads the leading number, so "1" gives True, while "0", an empty
                        ' string or non-numeric text give False.
                        Me.CreatePreviews = Val(.GetDictionarySetting(SettingsDictionary, "Audio.CreatePreviews", 0)) <> 0

                        ' CBool on the string accepts True/False text and numeric strings. Text it
                        ' cannot convert throws, which sends Load to the outer Catch with a False
                        ' result.
                        Me.CaptureMetadata = CBool(CStr(.GetDictionarySetting(SettingsDictionary, "MetadataCapture.Enabled", False)))
                        Me.MetadataFields = .GetDictionarySetting(SettingsDictionary, "MetadataCapture.Fields", "")
                        ' Any nonzero leading number turns this on.
                        Me.OnlyLogMetadataOnChange = Val(Val(.GetDictionarySetting(SettingsDictionary, "MetadataCapture.OnlyOnChange", False))) <> 0

                        ' Uses the same CBool conversion, so an unconvertible stored value fails
                        ' the whole load.
                        Me.AutoStart = CBool(.GetDictionarySetting(SettingsDictionary, "General.Autostart", True))

                        Me.EnableSilenceDetector = Val(.GetDictionarySetting(SettingsDictionary, "SilenceDetector.Enabled", False)) <> 0
                        ' Not bounded here. Validate later applies limits 1 and 100.
                        Me.SilenceVolumePercent = Val(.GetDictionarySetting(SettingsDictionary, "SilenceDetector.Threshold", 10))
                        Me.SilenceStartTriggerSec = ToRange(Val(.GetDictionarySetting(SettingsDictionary, "SilenceDetector.StartTrigger", 10)), 1, 999)
                        Me.SilenceEndTriggerSec = ToRange(Val(.GetDictionarySetting(SettingsDictionary, "SilenceDetector.EndTrigger", 2)), 1, 999)
                        ' This is the only place where the channel count is bounded.
                        Me.SilenceDetectorChannels = ToRange(Val(.GetDictionarySetting(SettingsDictionary, "SilenceDetector.Channels", 3)), 1, 3)

                        Me.PulseHardwareLine = Val(.GetDictionarySetting(SettingsDictionary, "SilenceDetector.PulseHardwareLine", 0)) <> 0
                        ' Validate later applies limits 1 and 60 to this value.
                        Me.PulseHardwareSs = Val(.GetDictionarySetting(SettingsDictionary, "SilenceDetector.PulseSeconds", 10))
                        Me.SilenceAlarmSendEmail = Val(.GetDictionarySetting(SettingsDictionary, "SilenceDetector.SendEmail", False)) <> 0
                        Me.SilenceAlarmSendEmailTo = .GetDictionarySetting(SettingsDictionary, "SilenceDetector.SendEmailTo", "")
                        Me.SilenceSendAdminEmail = Val(.GetDictionarySetting(SettingsDictionary, "SilenceDetector.SendAdminEmail", False)) <> 0

                        ' Can't use defaults of 0, as meaning something else, so set -1..
                        Me.PulseHardwareServerId = Val(.GetDictionarySetting(SettingsDictionary, "SilenceDetector.PulseServerId", -1))
                        Me.PulseDeviceId = Val(.GetDictionarySetting(SettingsDictionary, "SilenceDetector.PulseDeviceId", -1))
                        Me.PulseHardwareLineId = Val(.GetDictionarySetting(SettingsDictionary, "SilenceDetector.PulseLineId", -1))
                        Me.PulseHardwareServerName = .GetDictionarySetting(SettingsDictionary, "SilenceDetector.PulseServerName", "(not set)") ' Just in case. This is what should'nt appear in the UI
                        Me.PulseHardwareLineName = .GetDictionarySetting(SettingsDictionary, "SilenceDetector.PulseLineName", "(not set)")
                        Me.PulseDeviceName = .GetDictionarySetting(SettingsDictionary, "SilenceDetector.PulseDeviceName", "(not set)")

                        ' Appending "" turns the setting into a string before Val, so an empty
                        ' value gives 0 and DAB stays off.
                        Me.DABEnabled = Val(.GetDictionarySetting(SettingsDictionary, "DAB.Enabled", False) & "") <> 0
                        Me.DABPort = Val(.GetDictionarySetting(SettingsDictionary, "DAB.Port", 0))
                        Me.DABServiceName = .GetDictionarySetting(SettingsDictionary, "DAB.ServiceName", "")
                        Try
                            ' A decryption failure is only logged. DABServicePass keeps its
                            ' previous value and the load carries on with the remaining settings.
                            Me.DABServicePass = CryptoAES.Decrypt(CStr(.GetDictionarySetting(SettingsDictionary, "DAB.ServicePassword", "")), "CRYPTO_PASSPHRASE_PLACEHOLDER", "CRYPTO_SALT_PLACEHOLDER", "IV_PLACEHOLDER16")
                        Catch ex As Exception
                            Debug.Append("DAB Service decryption error:" & ex.Message, DebugMode.Normal, DebugIndent.None)
                        End Try
                        ' Uses CBool, unlike the Val-based flags around it, so text that cannot be
                        ' converted fails the load.
                        Me.DABPassThruEnabled = CBool(.GetDictionarySetting(SettingsDictionary, "DAB.PassThruEnabled", False))
                        Me.DABPassThruAddress = .GetDictionarySetting(SettingsDictionary, "DAB.PassThruIP", "")
                        ' The fallback is an empty string, which Val turns into 0.
                        Me.DABPassThruPort = Val(.GetDictionarySetting(SettingsDictionary, "DAB.PassThruPort", ""))
                        Me.DABPassThruServiceName = .GetDictionarySetting(SettingsDictionary, "DAB.PassThruServiceName", "")
                        Me.DABSendLateEmail = Val(.GetDictionarySetting(SettingsDictionary, "DAB.SendLateEmail", 0)) <> 0
                        ' CDbl converts the stored minutes, so "20" gives a 20-minute TimeSpan.
                        ' Text CDbl cannot convert throws and fails the load.
                        Me.DABEmailFrequency = TimeSpan.FromMinutes(CDbl(.GetDictionarySetting(SettingsDictionary, "Email.LateDabUpdateFrequencyMins", 20)))
                        Try
                            ' Handled like the main DAB password: an error is logged and the
                            ' previous DABPassThruServicePass is kept.
                            Me.DABPassThruServicePass = CryptoAES.Decrypt(CStr(.GetDictionarySetting(SettingsDictionary, "DAB.PassThruServicePassword", "")), "CRYPTO_PASSPHRASE_PLACEHOLDER", "CRYPTO_SALT_PLACEHOLDER", "IV_PLACEHOLDER16")
                        Catch ex As Exception
                            Debug.Append("DAB Pass-thru decryption error:" & ex.Message, DebugMode.Normal, DebugIndent.None)
                        End Try

                        ' Assigned to a Boolean through implicit conversion, so a stored value
                        ' that cannot be converted fails the load.
                        Me.EpgImportEnabled = .GetDictionarySetting(SettingsDictionary, "EPG.Enabled", False)
                        ' A missing key gives Val("") = 0 before ToRange with limits 0 and 65535.
                        Me.EpgPort = ToRange(Val(.GetDictionarySetting(SettingsDictionary, "EPG.Port", "")), 0, 65535)
                        Me.EpgSendLateEmail = .GetDictionarySetting(SettingsDictionary, "EPG.SendLateEmail", False)
                        ' The limits 1 and 1440 span one minute to one day. A missing key starts
                        ' from 0 before ToRange.
                        Me.EpgLateEmailMins = ToRange(Val(.GetDictionarySetting(SettingsDictionary, "EPG.SendLateEmailMins", "")), 1, 1440)

                        Me.CaptureTweets = Val(.GetDictionarySetting(SettingsDictionary, "MetadataCapture.CaptureTweets", 0)) <> 0
                        Me.CaptureTwitterAccounts = .GetDictionarySetting(SettingsDictionary, "MetadataCapture.CaptureTwitterAccounts", "")

                        'NowPlaying metadata
                        Me.ImportNowPlaying = Val(.GetDictionarySetting(SettingsDictionary, "NowPlayingMetadata.Enabled", "0")) <> 0
                        Me.NowPlayingPort = Val(.GetDictionarySetting(SettingsDictionary, "NowPlayingMetadata.Port", "0"))
                        ' For example, a stored 70000 leaves NowPlayingPort at 0 and
                        ' ImportNowPlaying False even when the Enabled key was 1. A value of -5 is
                        ' treated the same way.
                        If (NowPlayingPort < 0 OrElse NowPlayingPort > 65535) Then
                            NowPlayingPort = 0
                            ImportNowPlaying = False
                        End If
                    End With
                End If

                'Now get the relevant radioserial ports
                If bLoadHardware Then
                    ' Reuses the connection that is already open. Because this runs after the main
                    ' stage, Me.Name below is the freshly loaded name when both stages are
                    ' requested.
                    Me.Hardware = oDB.LoadHardware(DbConn, Me.ID)
                    ' Assign a reference
                    For Each hwc As Connection In Me.Hardware.Connections
                        ' Each connection's reference comes from a call given the same stream
                        ' name. If the main stage was skipped, the name already on the object is
                        ' used.
                        hwc.ConnectionReference = ModCommon.GetHardwareConnectionReference(Me.Name)
                    Next
                End If

            End Using

            ' Runs only when every requested stage finished without an exception, after the
            ' connection has been disposed.
            Validate()
            ' The not-found case has already returned, so reaching this line means success.
            bResult = True

        Catch ex As Exception
            ' Any exception from the database, a conversion or Validate ends up here. Properties
            ' set before the failure keep their new values.
            Me.LastError = ex.Message
            Debug.Append(ex.Message, DebugMode.Normal, DebugIndent.None)
            bResult = False
        End Try

        Debug.ExitMethod()
        Return bResult
    End Function


    ''' <summary>
    ''' Coerces the current property values into legal ranges in place. Load calls it after a
    ''' successful load, and callers can also run it on a Stream they built themselves.
    ''' </summary>
    Public Sub Validate()
        ' Change invalid entries in this to legal ones.
        Debug.EnterMethod()
        ' Ensures a trailing separator, so D:\Logs becomes D:\Logs\ on Windows. An empty root
        ' becomes just the separator. A root that already ends with one is left as it is.
        If Not Me.RootDirectory.EndsWith(System.IO.Path.DirectorySeparatorChar) Then
            Me.RootDirectory += System.IO.Path.DirectorySeparatorChar
        End If

        ' The upper limits are 24 * 10000 = 240000 hours here, 480000 for archiving and 720000 for
        ' deleting.
        Me.StandardiseAfterHours = ToRange(StandardiseAfterHours, 0, 24 * 10000)
        Me.ArchiveAfterHours = ToRange(ArchiveAfterHours, 0, 24 * 10000 * 2)
        Me.DeleteAfterHours = ToRange(DeleteAfterHours, 0, 24 * 10000 * 3)
        ' The enums are converted to Integer for ToRange and cast back. StreamType uses limits 1
        ' and 2, and AudioChannels uses 1 and 3.
        Me.StreamType = CType(ToRange(CInt(StreamType), 1, 2), LoggingAudioFormat.StreamType)
        Me.AudioChannels = CType(ToRange(CInt(AudioChannels), 1, 3), LogChannels)

        Me.SilenceStartTriggerSec = ToRange(SilenceStartTriggerSec, 1, 999)
        Me.SilenceEndTriggerSec = ToRange(SilenceEndTriggerSec, 1, 999)
        ' The volume threshold uses limits 1 and 100, and PulseHardwareSs uses 1 and 60.
        Me.SilenceVolumePercent = ToRange(SilenceVolumePercent, 1, 100)
        Me.PulseHardwareSs = ToRange(PulseHardwareSs, 1, 60)
        Debug.ExitMethod()
    End Sub

    ''' <summary>
    ''' Compares the nine DAB connection settings and returns True at the first difference.
    ''' DABSendLateEmail and DABEmailFrequency are not part of the check. Passwords are compared in
    ''' the decrypted form Load leaves them in. The VB &lt;&gt; operator on strings treats Nothing
    ''' and "" as equal.
    ''' </summary>
    Public Shared Function DabChanged(ByRef streamNow As Stream, ByRef NewStream As Stream) As Boolean

        If streamNow.DABEnabled <> NewStream.DABEnabled Then Return True
        If streamNow.DABServiceName <> NewStream.DABServiceName Then Return True
        If streamNow.DABServicePass <> NewStream.DABServicePass Then Return True
        If streamNow.DABPort <> NewStream.DABPort Then Return True
        If streamNow.DABPassThruServiceName <> NewStream.DABPassThruServiceName Then Return True
        If streamNow.DABPassThruServicePass <> NewStream.DABPassThruServicePass Then Return True
        If streamNow.DABPassThruPort <> NewStream.DABPassThruPort Then Return True
        If streamNow.DABPassThruEnabled <> NewStream.DABPassThruEnabled Then Return True
        If streamNow.DABPassThruAddress <> NewStream.DABPassThruAddress Then Return True

        Return False
    End Function


    ''' <summary>
    ''' Treats the connection lists as unordered. A different count counts as a change. Otherwise,
    ''' each live connection must find a new one with the same server Address, Port and Reference.
    ''' Matches are not removed from the search, so one new connection can satisfy several live
    ''' ones.
    ''' </summary>
    Public Shared Function HardwareChanged(ByRef streamNow As Stream, ByRef NewStream As Stream) As Boolean

        Dim bResult As Boolean = False
        If streamNow.Hardware.Connections.Count <> NewStream.Hardware.Connections.Count Then
            Return True
        End If
        For Each hwConLive As Connection In streamNow.Hardware.Connections
            Dim bFound As Boolean = False
            For Each hwConNew As Connection In NewStream.Hardware.Connections
                ' Only these three Server values are compared, so other differences between
                ' connections do not count as a change.
                If hwConLive.Server.Address = hwConNew.Server.Address AndAlso
                    hwConLive.Server.Port = hwConNew.Server.Port AndAlso
                    hwConLive.Server.Reference = hwConNew.Server.Reference Then
                    bFound = True
                    Exit For
                End If
            Next
            ' One unmatched live connection is enough, so the outer loop stops here.
            If Not bFound Then
                bResult = True
                Exit For
            End If
        Next

        Return bResult
    End Function

    ''' <summary>
    ''' Compares the capture-side settings: stream type, device or URL, channels, production sample
    ''' rate and root directory.
    ''' </summary>
    Public Shared Function RecorderSettingsChanged(ByRef streamNow As Stream, ByRef NewStream As Stream) As Boolean
        ' Logger restart required if the capture format changes
        If streamNow.StreamType <> NewStream.StreamType Then Return True
        If streamNow.DeviceIDOrURL <> NewStream.DeviceIDOrURL Then Return True
        If streamNow.AudioChannels <> NewStream.AudioChannels Then Return True
        If streamNow.ProductionFormat.Frequency <> NewStream.ProductionFormat.Frequency Then Return True
        If streamNow.RootDirectory <> NewStream.RootDirectory Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Returns True when the enable flag or the port differs. bResult is never changed, so reaching
    ''' the end returns False.
    ''' </summary>
    Public Shared Function NowPlayingChanged(ByRef streamNow As Stream, ByRef NewStream As Stream) As Boolean
        Dim bResult As Boolean = False
        If streamNow.ImportNowPlaying <> NewStream.ImportNowPlaying Then Return True
        If streamNow.NowPlayingPort <> NewStream.NowPlayingPort Then Return True
        Return bResult
    End Function

    ''' <summary>
    ''' A change in the tweet flag or in the account string, compared as a whole, returns True.
    ''' </summary>
    Public Shared Function TwitterChanged(ByRef streamNow As Stream, ByRef NewStream As Stream) As Boolean
        Dim bResult As Boolean = False
        If streamNow.CaptureTweets <> NewStream.CaptureTweets _
            OrElse streamNow.CaptureTwitterAccounts <> NewStream.CaptureTwitterAccounts Then Return True
        Return bResult
    End Function

    ''' <summary>
    ''' Compares the four EPG settings, returning True at the first difference.
    ''' </summary>
    Public Shared Function EpgChanged(ByRef streamNow As Stream, ByRef NewStream As Stream) As Boolean
        Dim bResult As Boolean = False
        If streamNow.EpgImportEnabled <> NewStream.EpgImportEnabled Then Return True
        If streamNow.EpgPort <> NewStream.EpgPort Then Return True
        If streamNow.EpgSendLateEmail <> NewStream.EpgSendLateEmail Then Return True
        If streamNow.EpgLateEmailMins <> NewStream.EpgLateEmailMins Then Return True
        Return bResult
    End Function

    ''' <summary>
    ''' Covers the detector's enable flag, email options, channels, trigger times and threshold. The
    ''' pulse-line settings are not part of this check, although RequiresRestart compares them.
    ''' </summary>
    Public Shared Function SilenceDetectorChanged(ByRef streamNow As Stream, ByRef NewStream As Stream) As Boolean
        Dim bResult As Boolean = False

        If streamNow.EnableSilenceDetector <> NewStream.EnableSilenceDetector Then Return True
        If streamNow.SilenceAlarmSendEmail <> NewStream.SilenceAlarmSendEmail Then Return True
        If streamNow.SilenceAlarmSendEmailTo <> NewStream.SilenceAlarmSendEmailTo Then Return True
        If streamNow.SilenceDetectorChannels <> NewStream.SilenceDetectorChannels Then Return True
        If streamNow.SilenceSendAdminEmail <> NewStream.SilenceSendAdminEmail Then Return True
        If streamNow.SilenceStartTriggerSec <> NewStream.SilenceStartTriggerSec Then Return True
        If streamNow.SilenceEndTriggerSec <> NewStream.SilenceEndTriggerSec Then Return True
        If streamNow.SilenceVolumePercent <> NewStream.SilenceVolumePercent Then Return True

        Return bResult
    End Function

    ''' <summary>
    ''' Compares the fields below with Equals and jumps to Res_True at any difference. Retention
    ''' hours, Description, ClientPath, AutoStart, Hardware, the Standard, Archive and Preview
    ''' formats, MetadataFormat and MetadataFields are not compared, so changing only those returns
    ''' False.
    ''' </summary>
    Public Shared Function RequiresRestart(ByRef streamNow As Stream, ByRef NewStream As Stream) As Boolean
        Debug.EnterMethod()
        With NewStream
            If Not .AudioChannels.Equals(streamNow.AudioChannels) Then GoTo Res_True
            ' Only the production format's Frequency is checked, so a change to its other
            ' properties alone does not count here.
            If Not .ProductionFormat.Frequency.Equals(streamNow.ProductionFormat.Frequency) Then GoTo Res_True
            If Not .CaptureMetadata.Equals(streamNow.CaptureMetadata) Then GoTo Res_True
            If Not .CaptureTweets.Equals(streamNow.CaptureTweets) Then GoTo Res_True
            If Not .CaptureTwitterAccounts.Equals(streamNow.CaptureTwitterAccounts) Then GoTo Res_True
            If Not .DABEnabled.Equals(streamNow.DABEnabled) Then GoTo Res_True
            If Not .DABPassThruAddress.Equals(streamNow.DABPassThruAddress) Then GoTo Res_True
            If Not .DABPassThruEnabled.Equals(streamNow.DABPassThruEnabled) Then GoTo Res_True
            If Not .DABPassThruPort.Equals(streamNow.DABPassThruPort) Then GoTo Res_True
            If Not .DABPassThruServiceName.Equals(streamNow.DABPassThruServiceName) Then GoTo Res_True
            If Not .DABPassThruServicePass.Equals(streamNow.DABPassThruServicePass) Then GoTo Res_True
            If Not .DABPort.Equals(streamNow.DABPort) Then GoTo Res_True
            If Not .DABServiceName.Equals(streamNow.DABServiceName) Then GoTo Res_True
            If Not .DABServicePass.Equals(streamNow.DABServicePass) Then GoTo Res_True
            If Not .DeviceIDOrURL.Equals(streamNow.DeviceIDOrURL) Then GoTo Res_True
            If Not .EnableSilenceDetector.Equals(streamNow.EnableSilenceDetector) Then GoTo Res_True
            If Not .EpgImportEnabled.Equals(streamNow.EpgImportEnabled) Then GoTo Res_True
            If Not .EpgPort.Equals(streamNow.EpgPort) Then GoTo Res_True
            If Not .EpgSendLateEmail.Equals(streamNow.EpgSendLateEmail) Then GoTo Res_True
            If Not .EpgLateEmailMins.Equals(streamNow.EpgLateEmailMins) Then GoTo Res_True
            ' String Equals is ordinal and case-sensitive, so renaming "Studio" to "studio"
            ' returns True.
            If Not .Name.Equals(streamNow.Name) Then GoTo Res_True
            If Not .OnlyLogMetadataOnChange.Equals(streamNow.OnlyLogMetadataOnChange) Then GoTo Res_True
            If Not .PulseDeviceId.Equals(streamNow.PulseDeviceId) Then GoTo Res_True
            If Not .PulseDeviceName.Equals(streamNow.PulseDeviceName) Then GoTo Res_True
            If Not .PulseHardwareLine.Equals(streamNow.PulseHardwareLine) Then GoTo Res_True
            If Not .PulseHardwareLineId.Equals(streamNow.PulseHardwareLineId) Then GoTo Res_True
            If Not .PulseHardwareLineName.Equals(streamNow.PulseHardwareLineName) Then GoTo Res_True
            If Not .PulseHardwareServerId.Equals(streamNow.PulseHardwareServerId) Then GoTo Res_True
            If Not .PulseHardwareServerName.Equals(streamNow.PulseHardwareServerName) Then GoTo Res_True
            If Not .PulseHardwareSs.Equals(streamNow.PulseHardwareSs) Then GoTo Res_True
            If Not .RootDirectory.Equals(streamNow.RootDirectory) Then GoTo Res_True
            If Not .SilenceAlarmSendEmail.Equals(streamNow.SilenceAlarmSendEmail) Then GoTo Res_True
            If Not .SilenceAlarmSendEmailTo.Equals(streamNow.SilenceAlarmSendEmailTo) Then GoTo Res_True
            If Not .SilenceDetectorChannels.Equals(streamNow.SilenceDetectorChannels) Then GoTo Res_True
            If Not .SilenceSendAdminEmail.Equals(streamNow.SilenceSendAdminEmail) Then GoTo Res_True
            If Not .SilenceStartTriggerSec.Equals(streamNow.SilenceStartTriggerSec) Then GoTo Res_True
            If Not .SilenceEndTriggerSec.Equals(streamNow.SilenceEndTriggerSec) Then GoTo Res_True
            If Not .SilenceVolumePercent.Equals(streamNow.SilenceVolumePercent) Then GoTo Res_True
            If Not .StreamType.Equals(streamNow.StreamType) Then GoTo Res_True
            ' Reached only when every check matched. Return leaves the With block, so Res_True is
            ' entered only through GoTo.
            Debug.ExitMethod("RequiresRestart: False")
            Return False
        End With
' Every differing path lands here, so the True result is logged in one place.
Res_True:
        Debug.ExitMethod("RequiresRestart: True")
        Return True
    End Function

    ''' <summary>
    ''' Returns False at the first differing field below and True otherwise. Fields outside this
    ''' list do not affect the result. These include DeleteAfterHours, PreviewFormat,
    ''' DABPassThruEnabled, the pulse IDs and names, and the EPG, Twitter and now-playing settings.
    ''' </summary>
    Public Shared Operator =(ByVal cls1 As Stream, ByVal cls2 As Stream) As Boolean
        Debug.EnterMethod()

        With cls1
            'Compare similar properties to detect changes
            ' __If you add a property, add it to the RequiresRestart method__
            If Not .Name.Equals(cls2.Name) Then Return False
            If Not .Description.Equals(cls2.Description) Then Return False
            If Not .RootDirectory.Equals(cls2.RootDirectory) Then Return False
            If Not .ClientPath.Equals(cls2.ClientPath) Then Return False
            ' The three formats are compared with LoggingAudioFormat's own Equals.
            If Not .ProductionFormat.Equals(cls2.ProductionFormat) Then Return False
            If Not .StandardFormat.Equals(cls2.StandardFormat) Then Return False
            If Not .ArchiveFormat.Equals(cls2.ArchiveFormat) Then Return False
            If Not .StandardiseAfterHours.Equals(cls2.StandardiseAfterHours) Then Return False
            If Not .ArchiveAfterHours.Equals(cls2.ArchiveAfterHours) Then Return False
            If Not .StreamType.Equals(cls2.StreamType) Then Return False
            If Not .DeviceIDOrURL.Equals(cls2.DeviceIDOrURL) Then Return False
            If Not .AudioChannels.Equals(cls2.AudioChannels) Then Return False

            If Not .CaptureMetadata.Equals(cls2.CaptureMetadata) Then Return False
            If Not .MetadataFormat.Equals(cls2.MetadataFormat) Then Return False
            If Not .EnableSilenceDetector.Equals(cls2.EnableSilenceDetector) Then Return False
            If Not .SilenceStartTriggerSec.Equals(cls2.SilenceStartTriggerSec) Then Return False
            If Not .SilenceEndTriggerSec.Equals(cls2.SilenceEndTriggerSec) Then Return False
            If Not .SilenceVolumePercent.Equals(cls2.SilenceVolumePercent) Then Return False
            If Not .PulseHardwareLine.Equals(cls2.PulseHardwareLine) Then Return False
            If Not .PulseHardwareSs.Equals(cls2.PulseHardwareSs) Then Return False
            If Not .SilenceAlarmSendEmailTo.Equals(cls2.SilenceAlarmSendEmailTo) Then Return False
            If Not .SilenceSendAdminEmail.Equals(cls2.SilenceSendAdminEmail) Then Return False

            If Not .DABEnabled.Equals(cls2.DABEnabled) Then Return False
            If Not .DABPort.Equals(cls2.DABPort) Then Return False
            If Not .DABServiceName.Equals(cls2.DABServiceName) Then Return False
            If Not .DABServicePass.Equals(cls2.DABServicePass) Then Return False
            If Not .DABPassThruAddress.Equals(cls2.DABPassThruAddress) Then Return False
            If Not .DABPassThruPort.Equals(cls2.DABPassThruPort) Then Return False
            If Not .DABPassThruServiceName.Equals(cls2.DABPassThruServiceName) Then Return False
            If Not .DABPassThruServicePass.Equals(cls2.DABPassThruServicePass) Then Return False
        End With

        Debug.ExitMethod()
        Return True
    End Operator

    ''' <summary>
    ''' VB requires = and &lt;&gt; to be declared as a pair. This one simply negates the = operator
    ''' above.
    ''' </summary>
    Public Shared Operator <>(ByVal cls1 As Stream, ByVal cls2 As Stream) As Boolean
        Return Not cls1 = cls2
    End Operator

End Class
