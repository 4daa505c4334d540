' Holds the settings for one Listen Again job: the log to read, the start and end of the time
' window, the audio format, where to publish (file, FTP or Mixcloud) and trace-file options. It
' loads these from a legacy INI-style .LSA file or an XML .LA5 file, and Write saves only as .LA5.
' Most property setters set BeenEdited when the value actually changes, and Read and a successful
' Write clear it, so callers can detect unsaved edits. Path must be set before Read, ReadAsync or
' Write, because its extension chooses the format. ActualStartTimeUtc and ActualEndTimeUtc turn
' the stored type, offset, date and time of day into UTC instants each time they are read.
Imports System.Text.RegularExpressions
Imports System.Xml
Imports GaldeLio.MLCore5
Imports GaldeLio.Multimedia5
Imports GaldeLio.Publishing5
Imports GaldeLio.Publishing5.Mixcloud

Public Class ListenAgainConfiguration
  'The contents of this class should be Xml file serialised



#Region "Constants"
  ''' <summary>
  ''' Matched case-insensitively against the legacy Start/End value for a same-day time such as
  ''' nowdayT06:00:00. The T must follow the word directly, so the offset form with a minus sign
  ''' never matches this pattern.
  ''' </summary>
  Private Const NOWDAY_PATTERN = "nowdayT\d{1,2}:\d{1,2}:\d{1,2}"
  ''' <summary>
  ''' Legacy form for a time a number of days back, such as NOWDAY-3T06:00:00, with one to three
  ''' digits for the day count.
  ''' </summary>
  Private Const NOWDAY_OFFSET_PATTERN = "NOWDAY-\d{1,3}T\d{1,2}:\d{1,2}:\d{1,2}"
  'Format of Date Pattern "yyyy-MM-ddTHH:mm:ss"
  Private Const DATE_PATTERN = "\d{4}-\d{1,2}-\d{1,2}T\d{1,2}:\d{1,2}:\d{1,2}"
#End Region

#Region "Enums"
  ''' <summary>
  ''' Enum values are written into .LA5 files through XElement as the member name, so renaming a
  ''' member changes what Write produces.
  ''' </summary>
  Public Enum PublishDestinationEnum
    File = 0
    Ftp = 1
    Mixcloud = 2
  End Enum

  ''' <summary>
  ''' Today uses the stored time on the current date. Offset uses that time StartDayOffset or
  ''' EndDayOffset days earlier. Custom uses the stored time on StartDate or EndDate.
  ''' </summary>
  Public Enum TimeEnum
    Today = 0
    Offset = 1
    Custom = 2
  End Enum

  Public Enum LogSourceTypeEnum
    Catalogue = 0
    Database = 1
  End Enum
#End Region

  ''' <summary>
  ''' Set True after reading a .LSA file and False after reading a .LA5 file; Write leaves it
  ''' unchanged.
  ''' </summary>
  Public Property IsVersion4File As Boolean

  ''' <summary>
  ''' Built from the local clock on every read, then converted with ToUniversalTime, which treats
  ''' the built value as local time. Example: Offset with StartDayOffset 1 and StartTime 09:00 gives
  ''' yesterday at 09:00 local, shifted by the machine's UTC offset. Only the date part of StartDate
  ''' is used, and StartTime replaces its time of day.
  ''' </summary>
  Public ReadOnly Property ActualStartTimeUtc As Date
    Get
      ' Remains Date.MinValue if StartTimeType holds a value outside the three enum members.
      Dim StartTime As Date = Date.MinValue

      Select Case Me.StartTimeType
        Case TimeEnum.Today
          StartTime = New Date(Now.Year, Now.Month, Now.Day, Me.StartTime.Hours, Me.StartTime.Minutes, Me.StartTime.Seconds)
        Case TimeEnum.Offset
          ' Subtracting whole days keeps the time of day, so an offset of 3 with 22:30 gives 22:30
          ' three days ago.
          StartTime = New Date(Now.Year, Now.Month, Now.Day, Me.StartTime.Hours, Me.StartTime.Minutes, Me.StartTime.Seconds).Subtract(TimeSpan.FromDays(Me.StartDayOffset))
        Case TimeEnum.Custom
          StartTime = New Date(Me.StartDate.Year, Me.StartDate.Month, Me.StartDate.Day, Me.StartTime.Hours, Me.StartTime.Minutes, Me.StartTime.Seconds)
      End Select

      StartTime = StartTime.ToUniversalTime

      Return StartTime
    End Get
  End Property

  ''' <summary>
  ''' Mirrors ActualStartTimeUtc using EndTimeType, EndDayOffset, EndDate and EndTime. The two are
  ''' computed independently, and nothing here checks that the end comes after the start.
  ''' </summary>
  Public ReadOnly Property ActualEndTimeUtc As Date
    Get
      Dim EndTime As Date = Date.MinValue

      Select Case Me.EndTimeType
        Case TimeEnum.Today
          EndTime = New Date(Now.Year, Now.Month, Now.Day, Me.EndTime.Hours, Me.EndTime.Minutes, Me.EndTime.Seconds)
        Case TimeEnum.Offset
          EndTime = New Date(Now.Year, Now.Month, Now.Day, Me.EndTime.Hours, Me.EndTime.Minutes, Me.EndTime.Seconds).Subtract(TimeSpan.FromDays(Me.EndDayOffset))
        Case TimeEnum.Custom
          EndTime = New Date(Me.EndDate.Year, Me.EndDate.Month, Me.EndDate.Day, Me.EndTime.Hours, Me.EndTime.Minutes, Me.EndTime.Seconds)
      End Select

      EndTime = EndTime.ToUniversalTime

      Return EndTime
    End Get
  End Property

  ''' <summary>
  ''' Write saves this as mixcloudAuthToken only when it is not Nothing.
  ''' </summary>
  Private _mixcloudAuthToken As String = ""
  Public Property MixcloudAuthToken As String
    Get
      Return Me._mixcloudAuthToken
    End Get
    Set(value As String)
      ' VB string equality treats Nothing and "" as equal, so assigning Nothing over an empty
      ' value is a no-op and does not mark the object edited. Every string property below follows
      ' the same pattern.
      If value = Me._mixcloudAuthToken Then Return
      Me._mixcloudAuthToken = value
      Me.BeenEdited = True
    End Set
  End Property

  ''' <summary>
  ''' Write does not save this as its own element. Reading a .LA5 file sets it from the mixcloud
  ''' title.
  ''' </summary>
  Private _publisherTitle As String = ""
  Public Property PublisherTitle As String
    Get
      Return Me._publisherTitle
    End Get
    Set(value As String)
      If value = Me._publisherTitle Then Return
      Me._publisherTitle = value
      Me.BeenEdited = True
    End Set
  End Property

  Dim _LogSourceType As LogSourceTypeEnum = LogSourceTypeEnum.Catalogue

  Public Property LogSourceType() As LogSourceTypeEnum
    Get
      Return _LogSourceType
    End Get
    Set(ByVal value As LogSourceTypeEnum)
      If value = Me._LogSourceType Then Return
      Me._LogSourceType = value
      Me.BeenEdited = True
    End Set
  End Property

  Private _clientOverridePath As String = ""
  Public Property ClientOverridePath As String
    Get
      Return Me._clientOverridePath
    End Get
    Set(ByVal value As String)
      If value = Me._clientOverridePath Then Return
      Me._clientOverridePath = value
      Me.BeenEdited = True
    End Set
  End Property

  Dim _LogSource As String = ""

  Public Property LogSource() As String
    Get
      Return _LogSource
    End Get
    Set(ByVal value As String)
      If value = _LogSource Then Return
      _LogSource = value
      Me.BeenEdited = True
    End Set
  End Property

  ''' <summary>
  ''' Starts at 0, which is also the value used when a .LA5 file has no logId element.
  ''' </summary>
  Dim _LogId As Integer

  Public Property LogId() As Integer
    Get
      Return _LogId
    End Get
    Set(ByVal value As Integer)
      If value = Me._LogId Then Return
      Me._LogId = value
      Me.BeenEdited = True
    End Set
  End Property

  Dim _LogName As String = ""

  Public Property LogName() As String
    Get
      Return _LogName
    End Get
    Set(ByVal value As String)
      If value = Me._LogName Then Return
      Me._LogName = value
      Me.BeenEdited = True
    End Set
  End Property

  ''' <summary>
  ''' StartTimeType chooses which of StartDate, StartDayOffset and StartTime feed
  ''' ActualStartTimeUtc. The type defaults to Today (zero) and the offset defaults to one day.
  ''' </summary>
  Dim _StartTimeType As TimeEnum
  Dim _StartDate As Date = Now
  Dim _StartDayOffset As Integer = 1
  ''' <summary>
  ''' Defaults to the hour before construction, on the hour. For example, an object built at 14:25
  ''' starts at 13:00.
  ''' </summary>
  Dim _StartTime As TimeSpan = New TimeSpan(Now.Subtract(TimeSpan.FromHours(1)).Hour, 0, 0)

  Public Property StartTimeType() As TimeEnum
    Get
      Return Me._StartTimeType
    End Get
    Set(ByVal value As TimeEnum)
      If value = Me._StartTimeType Then Return
      Me._StartTimeType = value
      Me.BeenEdited = True
    End Set
  End Property

  Public Property StartDate() As Date
    Get
      Return Me._StartDate
    End Get
    Set(ByVal value As Date)
      If value = Me._StartDate Then Return
      Me._StartDate = value
      Me.BeenEdited = True
    End Set
  End Property

  Public Property StartDayOffset() As Integer
    Get
      Return Me._StartDayOffset
    End Get
    Set(ByVal value As Integer)
      If value = Me._StartDayOffset Then Return
      Me._StartDayOffset = value
      Me.BeenEdited = True
    End Set
  End Property

  Public Property StartTime() As TimeSpan
    Get
      Return Me._StartTime
    End Get
    Set(ByVal value As TimeSpan)
      If value = Me._StartTime Then Return
      Me._StartTime = value
      Me.BeenEdited = True
    End Set
  End Property

  Dim _EndTimeType As TimeEnum
  Dim _EndDate As Date = Now
  Dim _EndDayOffset As Integer = 1
  ''' <summary>
  ''' Defaults to the current hour on the hour, so an object built at 14:25 ends at 14:00 and a new
  ''' configuration spans the previous full hour.
  ''' </summary>
  Dim _EndTime As TimeSpan = New TimeSpan(Now.Hour, 0, 0)

  Public Property EndTimeType() As TimeEnum
    Get
      Return Me._EndTimeType
    End Get
    Set(ByVal value As TimeEnum)
      If value = Me._EndTimeType Then Return
      Me._EndTimeType = value
      Me.BeenEdited = True
    End Set
  End Property

  Public Property EndDate() As Date
    Get
      Return Me._EndDate
    End Get
    Set(ByVal value As Date)
      If value = Me._EndDate Then Return
      Me._EndDate = value
      Me.BeenEdited = True
    End Set
  End Property

  Public Property EndDayOffset() As Integer
    Get
      Return Me._EndDayOffset
    End Get
    Set(ByVal value As Integer)
      If value = Me._EndDayOffset Then Return
      Me._EndDayOffset = value
      Me.BeenEdited = True
    End Set
  End Property

  Public Property EndTime() As TimeSpan
    Get
      Return Me._EndTime
    End Get
    Set(ByVal value As TimeSpan)
      If value = Me._EndTime Then Return
      Me._EndTime = value
      Me.BeenEdited = True
    End Set
  End Property

  ''' <summary>
  ''' Starts as AAC, 44.1 kHz, stereo, 128 kbit/s from DefaultAudioFormat.
  ''' </summary>
  Dim _AudioFormat As LoggingAudioFormat = DefaultAudioFormat()

  Public Property AudioFormat() As LoggingAudioFormat
    Get
      Return Me._AudioFormat
    End Get
    Set(ByVal value As LoggingAudioFormat)
      ' Uses LoggingAudioFormat.Equals for the comparison. When the current value is Nothing, any
      ' assignment, even Nothing, is stored and marks the object edited.
      If Me._AudioFormat IsNot Nothing AndAlso Me._AudioFormat.Equals(value) Then Return
      Me._AudioFormat = value
      Me.BeenEdited = True
    End Set
  End Property

  ''' <summary>
  ''' These are the defaults for a new object: File destination, FTP port 21 and passive mode on.
  ''' Reading a .LA5 file that lacks these elements gives Ftp and passive off instead.
  ''' </summary>
  Dim _PublishType As PublishDestinationEnum = PublishDestinationEnum.File
  Dim _FileDestination As String = ""
  Dim _FtpDestination As String = ""
  Dim _FtpPort As Integer = 21
  Dim _FtpPassiveMode As Boolean = True
  Dim _FtpUsername As String = ""
  Dim _FtpPassword As String = ""
  Dim _LogFile As String = ""
  Dim _ClearLogFileBeforeUse As Boolean = False
  Dim _LogOnSuccess As Boolean = False
  Dim _LogOnFailure As Boolean = False

  Public Property PublishType() As PublishDestinationEnum
    Get
      Return Me._PublishType
    End Get
    Set(ByVal value As PublishDestinationEnum)
      If value = Me._PublishType Then Return
      Me._PublishType = value
      Me.BeenEdited = True
    End Set
  End Property

  Public Property FileDestination() As String
    Get
      Return Me._FileDestination
    End Get
    Set(ByVal value As String)
      If value = Me._FileDestination Then Return
      Me._FileDestination = value
      Me.BeenEdited = True
    End Set
  End Property

  Public Property FtpDestination() As String
    Get
      Return Me._FtpDestination
    End Get
    Set(ByVal value As String)
      If value = Me._FtpDestination Then Return
      Me._FtpDestination = value
      Me.BeenEdited = True
    End Set
  End Property

  Public Property FtpPort() As Integer
    Get
      Return Me._FtpPort
    End Get
    Set(ByVal value As Integer)
      If value = Me._FtpPort Then Return
      Me._FtpPort = value
      Me.BeenEdited = True
    End Set
  End Property

  Public Property FtpUsername() As String
    Get
      Return Me._FtpUsername
    End Get
    Set(ByVal value As String)
      If value = Me._FtpUsername Then Return
      Me._FtpUsername = value
      Me.BeenEdited = True
    End Set
  End Property

  Public Property FtpPassword() As String
    Get
      Return Me._FtpPassword
    End Get
    Set(ByVal value As String)
      If value = Me._FtpPassword Then Return
      Me._FtpPassword = value
      Me.BeenEdited = True
    End Set
  End Property

  Public Property FtpPassiveMode As Boolean
    Get
      Return Me._FtpPassiveMode
    End Get
    Set(value As Boolean)
      If value = Me._FtpPassiveMode Then Return
      Me._FtpPassiveMode = value
      Me.BeenEdited = True
    End Set
  End Property

  Public Property LogFile() As String
    Get
      Return Me._LogFile
    End Get
    Set(ByVal value As String)
      If value = Me._LogFile Then Return
      Me._LogFile = value
      Me.BeenEdited = True
    End Set
  End Property

  ''' <summary>
  ''' Backed by _ClearLogFileBeforeUse and saved as the clearTrace element.
  ''' </summary>
  Public Property ClearLogFile() As Boolean
    Get
      Return Me._ClearLogFileBeforeUse
    End Get
    Set(ByVal value As Boolean)
      If value = Me._ClearLogFileBeforeUse Then Return
      Me._ClearLogFileBeforeUse = value
      Me.BeenEdited = True
    End Set
  End Property

  ''' <summary>
  ''' LogFileOnSuccess and LogFileOnFailure gate AddToLogFile: a message of either kind is dropped
  ''' unless its flag is on.
  ''' </summary>
  Public Property LogFileOnSuccess() As Boolean
    Get
      Return Me._LogOnSuccess
    End Get
    Set(ByVal value As Boolean)
      If value = Me._LogOnSuccess Then Return
      Me._LogOnSuccess = value
      Me.BeenEdited = True
    End Set
  End Property

  Public Property LogFileOnFailure() As Boolean
    Get
      Return Me._LogOnFailure
    End Get
    Set(ByVal value As Boolean)
      If value = Me._LogOnFailure Then Return
      Me._LogOnFailure = value
      Me.BeenEdited = True
    End Set
  End Property

  Private _Edited As Boolean
  ''' <summary>
  ''' The setter only stores the value. Other setters set it True on a real change, and Read and a
  ''' successful Write set it False.
  ''' </summary>
  Public Property BeenEdited As Boolean
    Get
      Return Me._Edited
    End Get
    Set(value As Boolean)
      If value = Me._Edited Then Exit Property

      _Edited = value
    End Set
  End Property

  Private _PublishItem As IPublishable
  ''' <summary>
  ''' The setter does not touch BeenEdited, so replacing the item alone does not count as an unsaved
  ''' edit. Write saves the item only when it is a MixcloudUpload.
  ''' </summary>
  Public Property PublishableItem As IPublishable
    Get
      Return Me._PublishItem
    End Get
    Set(value As IPublishable)
      If Not Me._PublishItem Is Nothing AndAlso Me._PublishItem.Equals(value) Then Exit Property

      Me._PublishItem = value
    End Set
  End Property

  Private _createCueFile As Boolean
  Public Property CreateCueFile As Boolean
    Get
      Return Me._createCueFile
    End Get
    Set(ByVal value As Boolean)
      If Me._createCueFile.Equals(value) Then Exit Property

      Me._createCueFile = value
      Me.BeenEdited = True
    End Set
  End Property

  ''' <summary>
  ''' Leaves Path as Nothing; assign Path before calling Read, ReadAsync or Write.
  ''' </summary>
  Public Sub New()

  End Sub

  Public Sub New(ByVal configFile As String)
    Me.Path = configFile
  End Sub

  ''' <summary>
  ''' Holds the name of the programme logging configuration to which this applies.
  ''' </summary>
  Public Property Path As String

  ''' <summary>
  ''' Runs the load synchronously on the caller's thread; ReadAsync runs the same code on the thread
  ''' pool.
  ''' </summary>
  Public Sub Read()
    Me.ReadInternal()
  End Sub

  ''' <summary>
  ''' Chooses the parser by file extension. Every property assigned during the load sets BeenEdited,
  ''' so the flag is cleared only after a load completes without throwing.
  ''' </summary>
  Private Sub ReadInternal()

    Dim Extension As String = System.IO.Path.GetExtension(Me.Path)

    ' The comparison is case-insensitive, so ".lsa" and ".LSA" both match. A path with no
    ' extension falls through to Case Else.
    Select Case Extension.ToUpper
      Case ".LSA"
        'READ FROM Legacy LISTEN AGAIN
        Dim l As cINIFile = New cINIFile(Me.Path)
        Dim strData As String
        strData = l.ReadString("TimeRange", "Start", "")
        Me.GetLegacyStartDate(strData)
        strData = l.ReadString("TimeRange", "End", "")
        Me.GetLegacyEndDate(strData)
        ' A missing Type is treated as FTP. The Mixcloud case reads no Location, so both
        ' destination paths keep their previous values.
        strData = l.ReadString("Destination", "Type", "FTP")
        Select Case strData.ToUpper
          Case "FTP"
            Me.PublishType = PublishDestinationEnum.Ftp
            Me.FtpDestination = l.ReadString("Destination", "Location", "")
          Case "FILE"
            Me.PublishType = PublishDestinationEnum.File
            Me.FileDestination = l.ReadString("Destination", "Location", "")
          Case "MIXCLOUD"
            Me.PublishType = PublishDestinationEnum.Mixcloud

        End Select
        ' The FTP credentials are read whatever the destination type is.
        Me.FtpUsername = l.ReadString("Destination", "FTPUsername", "")
        Me.FtpPassword = l.ReadString("Destination", "FTPPassword", "")
        strData = l.ReadString("Destination", "FTPPassive", "")
        ' CBool(Val(...)) maps "1" to True, and "0" or non-numeric text to False, because Val
        ' returns 0 for it. A blank entry leaves the current value.
        If Not String.IsNullOrWhiteSpace(strData) Then Me.FtpPassiveMode = CBool(Val(strData))
        strData = l.ReadString("Destination", "FTPPort", "")
        If Not String.IsNullOrWhiteSpace(strData) Then
          ' Val takes the leading number, so "2121" gives 2121. The result is passed to ToRange
          ' with the limits 0 and 65535 before being stored.
          FtpPort = CInt(ToRange(Val(strData), 0, 65535))
        End If
        Me.LogFile = l.ReadString("Logging", "Filename", "")
        strData = l.ReadString("Logging", "ClearBeforeUse", "")
        If Not String.IsNullOrWhiteSpace(strData) Then Me.ClearLogFile = CBool(Val(strData))
        strData = l.ReadString("Logging", "OnSuccess", "")
        If Not String.IsNullOrWhiteSpace(strData) Then Me.LogFileOnSuccess = CBool(Val(strData))
        strData = l.ReadString("Logging", "OnFail", "")
        If Not String.IsNullOrWhiteSpace(strData) Then Me.LogFileOnFailure = CBool(Val(strData))

        'Listen Again Audio Format
        strData = l.ReadString("AudioFormat", "Serialisation", "")

        ' The AAC default is replaced only when the file stores a serialisation.
        If Not String.IsNullOrWhiteSpace(strData) Then AudioFormat = GetLegacyAudioFormat(strData)
        Me.IsVersion4File = True
      Case ".LA5"
        Try
          ' xDoc.Element looks only at the root, so the document root itself must be named
          ' listenAgain5.
          Dim xDoc As XDocument = XDocument.Load(Path)
          Dim xListenAgain As XElement = xDoc.Element("listenAgain5")
          If xListenAgain Is Nothing Then Throw New FormatException("The specified file is not recognised as a Listen Again configuration file.")

          'Log Source
          LogSourceType = ReadSettingFromXml(Of ListenAgainConfiguration.LogSourceTypeEnum)(xListenAgain, "logSourceType", LogSourceTypeEnum.Catalogue)
          LogSource = ReadXmlValue(xListenAgain, "logSource", "")
          LogId = ReadSettingFromXml(Of Integer)(xListenAgain, "logId", 0)
          LogName = ReadXmlValue(xListenAgain, "logName", "")
          ClientOverridePath = ReadXmlValue(xListenAgain, "clientOverridePath", "")

          'Times
          StartTimeType = ReadSettingFromXml(Of ListenAgainConfiguration.TimeEnum)(xListenAgain, "startTimeType", ListenAgainConfiguration.TimeEnum.Today)
          ' The day offsets go through ToRange with the limits 1 and 365. The times of day go
          ' through ToRange with the limits zero and 23:59:59.
          StartDayOffset = ToRange(ReadSettingFromXml(Of Integer)(xListenAgain, "startTimeOffset", 1), 1, 365)

          ' Write stores the dates in the round-trip "o" format, and Local mode converts the
          ' parsed value to local time.
          StartDate = XmlConvert.ToDateTime(ReadXmlValue(xListenAgain, "startDate", Date.Now.ToString), XmlDateTimeSerializationMode.Local)
          StartTime = ToRange(ReadSettingFromXml(Of TimeSpan)(xListenAgain, "startTime", TimeSpan.Zero), TimeSpan.Zero, TimeSpan.FromDays(1).Subtract(TimeSpan.FromSeconds(1)))

          EndTimeType = ReadSettingFromXml(Of ListenAgainConfiguration.TimeEnum)(xListenAgain, "endTimeType", ListenAgainConfiguration.TimeEnum.Today)
          EndDayOffset = ToRange(ReadSettingFromXml(Of Integer)(xListenAgain, "endTimeOffset", 1), 1, 365)

          EndDate = XmlConvert.ToDateTime(ReadXmlValue(xListenAgain, "endDate", Date.Now.ToString), XmlDateTimeSerializationMode.Local)
          EndTime = ToRange(ReadSettingFromXml(Of TimeSpan)(xListenAgain, "endTime", TimeSpan.Zero), TimeSpan.Zero, TimeSpan.FromDays(1).Subtract(TimeSpan.FromSeconds(1)))

          'Audio Format
          Dim strTemp As String = ReadSettingFromXml(xListenAgain, "audioFormat", "")
          ' If FromString returns Nothing, the next line substitutes the default format, so
          ' AudioFormat is never left as Nothing after a .LA5 load.
          AudioFormat = LoggingAudioFormat.FromString(strTemp)

          If AudioFormat Is Nothing Then AudioFormat = DefaultAudioFormat()


          'Publish Destination
          PublishType = ReadSettingFromXml(Of ListenAgainConfiguration.PublishDestinationEnum)(xListenAgain, "publishDestinationType", ListenAgainConfiguration.PublishDestinationEnum.Ftp)
          FileDestination = ReadSettingFromXml(xListenAgain, "fileDestination", "")
          FtpDestination = ReadSettingFromXml(xListenAgain, "ftpDestination", "")
          FtpPort = ToRange(ReadSettingFromXml(Of Integer)(xListenAgain, "publishFtpPort", 21), 0, 65535)
          FtpPassiveMode = ReadSettingFromXml(Of Boolean)(xListenAgain, "publishFtpPassive", False)
          FtpUsername = ReadSettingFromXml(xListenAgain, "publishFtpUsername", "")
          ' Write encrypts this value with CryptoAES.Encrypt using the same three trailing
          ' arguments, so both calls must be changed together.
          FtpPassword = GaldeLio.MLCore5.CryptoAES.Decrypt(ReadSettingFromXml(xListenAgain, "publishFtpPassword", ""), "<crypto-passphrase>", "<crypto-salt>", "<crypto-iv>")

          'Logging
          LogFile = ReadSettingFromXml(xListenAgain, "traceFile", "")
          ClearLogFile = ReadSettingFromXml(Of Boolean)(xListenAgain, "clearTrace", False)
          LogFileOnSuccess = ReadSettingFromXml(Of Boolean)(xListenAgain, "traceSuccess", False)
          LogFileOnFailure = ReadSettingFromXml(Of Boolean)(xListenAgain, "traceFailure", False)

          'Create Cue File
          CreateCueFile = ReadSettingFromXml(Of Boolean)(xListenAgain, "createCueFile", False)

          'Mixcloud Authentication Token
          MixcloudAuthToken = ReadSettingFromXml(xListenAgain, "mixcloudAuthToken", "")

          'Publish to Mixcloud
          Dim xMixcloud As XElement = xListenAgain.Element("mixcloud")
          ' The element exists only when Write had a MixcloudUpload. Without it, PublishableItem
          ' keeps whatever it held before Read.
          If xMixcloud IsNot Nothing Then
            Dim up As MixcloudUpload = New MixcloudUpload
            up.Name = ReadSettingFromXml(xMixcloud, "title", "")
            up.Description = ReadSettingFromXml(xMixcloud, "description", "")
            up.PictureFilename = ReadSettingFromXml(xMixcloud, "pictureFile", "")
            ' Splits on "||||", matching the Join in Write, and drops blank pieces. For example,
            ' "rock||||||||jazz" yields rock and jazz.
            Dim tags As List(Of String) = Split(ReadSettingFromXml(xMixcloud, "tags", ""), "||||").ToList.Where(Function(t) Not String.IsNullOrWhiteSpace(t)).ToList
            ' With no tags left, up.Tags keeps whatever MixcloudUpload sets by default.
            If tags IsNot Nothing AndAlso tags.Count > 0 Then up.Tags = New ObjectModel.ObservableCollection(Of String)(tags)
            up.IsProAccount = ReadSettingFromXml(Of Boolean)(xMixcloud, "isProAccount", False)
            up.DisableComments = ReadSettingFromXml(Of Boolean)(xMixcloud, "disableComments", False)
            up.HideStats = ReadSettingFromXml(Of Boolean)(xMixcloud, "hideStats", False)
            Dim unlisted As Boolean = ReadSettingFromXml(Of Boolean)(xMixcloud, "unlisted", False)
            ' An unlisted flag takes precedence: publishTime and publishDate are then not read at
            ' all.
            If unlisted Then
              up.PublishTimeType = PublishTimeEnum.Unlisted
            Else
              up.PublishTimeType = ReadSettingFromXml(Of PublishTimeEnum)(xMixcloud, "publishTime", PublishTimeEnum.Immediate)
              up.PublishDate = ReadSettingFromXml(Of Date)(xMixcloud, "publishDate", Date.MinValue)
              ' A past or missing date (MinValue) is moved to one hour from now, so a scheduled
              ' upload read back never points to the past.
              If up.PublishDate < Now Then up.PublishDate = Now.AddHours(1)
            End If

            Me.PublishableItem = up
            PublisherTitle = ReadSettingFromXml(xMixcloud, "title", "")
          End If

          Me.IsVersion4File = False
        Catch ex As Exception
          ' The log entry is written using the LogFile and LogFileOnFailure values loaded so far,
          ' so a failure before traceFile is read goes only where earlier settings point. The
          ' exception is rethrown, and BeenEdited is not reset.
          Me.AddToLogFile(ex.Message, True)
          Throw
        End Try

      ' Covers any other extension, including none. The error is logged as a failure before the
      ' FormatException is raised.
      Case Else
        Dim err As String = "The specified file is not recognised as a Listen Again configuration file."
        Me.AddToLogFile(err, True)
        Throw New FormatException(err)
    End Select

    ' Clears the flag that the property assignments above have set.
    Me.BeenEdited = False
  End Sub

  ''' <summary>
  ''' Decodes the legacy serialisation through AudioFormat.LegacySerialisation and maps it onto a
  ''' LoggingAudioFormat. It starts from AAC, 44.1 kHz, 192 kbit/s, stereo, then picks the
  ''' container. The bit rate and frequency are taken only when some available format for that
  ''' container offers them.
  ''' </summary>
  Private Function GetLegacyAudioFormat(ByVal str As String) As LoggingAudioFormat
    Dim fmt As Multimedia5.AudioFormat = New Multimedia5.AudioFormat()
    fmt.LegacySerialisation = str

    Dim laf As LoggingAudioFormat = New LoggingAudioFormat
    With laf
      .Format = LoggingAudioFormat.FileFormat.Aac
      .Frequency = LoggingAudioFormat.AudioFrequency.Freq_44100
      .BitRate = LoggingAudioFormat.AudioBitRate.b_192
      .Channels = LoggingAudioFormat.AudioChannels.Stereo
    End With

    Dim availableFormats As List(Of LoggingAudioFormat)

    Select Case fmt.FormatType
      Case Multimedia5.AudioFormat.FormatTypeEnum.Wav
        If fmt.WavFormatTag = Multimedia5.AudioFormat.WavFormatTagsEnum.MPEG_Layer3 Then
          'MP3 Content
          laf.Format = LoggingAudioFormat.FileFormat.Mp3
          availableFormats = LoggingAudioFormat.GetAvailableFormats(LoggingAudioFormat.FileFormat.Mp3)
          ' Bit rate 0 is stored for both the MP3 and WAV results.
          laf.BitRate = 0
        Else
          'WAV Content
          availableFormats = LoggingAudioFormat.GetAvailableFormats(LoggingAudioFormat.FileFormat.Wav)
          laf.Format = LoggingAudioFormat.FileFormat.Wav
          laf.BitRate = 0
        End If
      Case Multimedia5.AudioFormat.FormatTypeEnum.Encoded
        availableFormats = LoggingAudioFormat.GetAvailableFormats(LoggingAudioFormat.FileFormat.Aac)
        ' Compares numerically. For example, a legacy bit rate of 128 is kept if any AAC format
        ' offers 128; otherwise 192 remains.
        Dim bitRates As List(Of Double) = availableFormats.Select(Function(f) Val(f.BitRate)).Distinct.ToList
        If bitRates.Contains(Val(fmt.BitRate)) Then laf.BitRate = CInt(Val(fmt.BitRate))
      Case Else
        ' Other format types return the AAC defaults unchanged; their channel count is not copied.
        Return laf
    End Select

    'Channels
    laf.Channels = fmt.Channels

    ' The legacy sample rate is used only when it appears among the frequencies of the available
    ' formats; otherwise 44.1 kHz remains.
    Dim tempFrequencies As List(Of LoggingAudioFormat.AudioFrequency) = availableFormats.Select(Function(f) f.Frequency).Distinct.ToList
    If tempFrequencies.Contains(CInt(Val(fmt.SampleRate))) Then laf.Frequency = fmt.SampleRate
    Return laf
  End Function


  ''' <summary>
  ''' Accepts only .LA5 and throws ArgumentException before touching the disk for anything else. It
  ''' builds the whole document in memory, then replaces the file in one write.
  ''' </summary>
  Public Sub Write()
    Dim Extension As String = System.IO.Path.GetExtension(Me.Path)

    Select Case Extension.ToUpper
      Case ".LA5" 'Ok, write the file
      Case Else : Throw New ArgumentException(String.Format("The file extension {0} is not supported.", Extension))
    End Select

    Dim xListenAgain As XElement = Nothing

    'Listen Again
    xListenAgain = New XElement("listenAgain5")

    xListenAgain.Add(New XElement("logSourceType", Me.LogSourceType))
    ' Text values are wrapped in XCData so that paths, names and descriptions keep characters such
    ' as < and & verbatim.
    xListenAgain.Add(New XElement("logSource", New XCData(Me.LogSource)))
    xListenAgain.Add(New XElement("logId", Me.LogId))
    ' LogName is replaced by empty text when Nothing, because XCData rejects a null value.
    xListenAgain.Add(New XElement("logName", New XCData(If(Me.LogName, ""))))
    xListenAgain.Add(New XElement("clientOverridePath", New XCData(Me.ClientOverridePath)))

    xListenAgain.Add(New XElement("startTimeType", Me.StartTimeType))
    xListenAgain.Add(New XElement("startTimeOffset", Me.StartDayOffset))
    ' The "o" round-trip format is what ReadInternal parses back with XmlConvert.ToDateTime.
    xListenAgain.Add(New XElement("startDate", New XCData(Me.StartDate.ToString("o"))))
    xListenAgain.Add(ToXElement(Me.StartTime, "startTime"))

    xListenAgain.Add(New XElement("endTimeType", Me.EndTimeType))
    xListenAgain.Add(New XElement("endTimeOffset", Me.EndDayOffset))
    xListenAgain.Add(New XElement("endDate", New XCData(Me.EndDate.ToString("o"))))
    xListenAgain.Add(ToXElement(Me.EndTime, "endTime"))

    ' ReadInternal reads this text back with LoggingAudioFormat.FromString.
    xListenAgain.Add(New XElement("audioFormat", Me.AudioFormat.ToString))

    xListenAgain.Add(New XElement("publishDestinationType", Me.PublishType))
    xListenAgain.Add(New XElement("fileDestination", New XCData(Me.FileDestination)))
    xListenAgain.Add(New XElement("ftpDestination", New XCData(Me.FtpDestination)))
    xListenAgain.Add(New XElement("publishFtpPort", Me.FtpPort))
    xListenAgain.Add(New XElement("publishFtpPassive", Me.FtpPassiveMode))
    xListenAgain.Add(New XElement("publishFtpUsername", New XCData(Me.FtpUsername)))
    ' Saved encrypted; ReadInternal reverses this with CryptoAES.Decrypt using the same arguments.
    xListenAgain.Add(New XElement("publishFtpPassword", CryptoAES.Encrypt(Me.FtpPassword, "<crypto-passphrase>", "<crypto-salt>", "<crypto-iv>")))

    xListenAgain.Add(New XElement("traceFile", Me.LogFile))
    xListenAgain.Add(New XElement("clearTrace", Me.ClearLogFile))
    xListenAgain.Add(New XElement("traceSuccess", Me.LogFileOnSuccess))
    xListenAgain.Add(New XElement("traceFailure", Me.LogFileOnFailure))

    xListenAgain.Add(New XElement("createCueFile", Me.CreateCueFile))

    'New for v5
    If Not Me.MixcloudAuthToken Is Nothing Then
      xListenAgain.Add(New XElement("mixcloudAuthToken", New XCData(Me.MixcloudAuthToken)))
    End If

    ' Reads the backing field directly; only a MixcloudUpload produces the mixcloud block.
    Dim pub As MixcloudUpload = TryCast(Me._PublishItem, MixcloudUpload)
    If Not pub Is Nothing Then
      Dim xMixcloud As XElement = New XElement("mixcloud")
      xMixcloud.Add(New XElement("title", New XCData(pub.Name)))
      xMixcloud.Add(New XElement("description", New XCData(pub.Description)))
      xMixcloud.Add(New XElement("pictureFile", pub.PictureFilename))
      xMixcloud.Add(New XElement("isProAccount", pub.IsProAccount))
      xMixcloud.Add(New XElement("disableComments", pub.DisableComments))
      xMixcloud.Add(New XElement("hideStats", pub.HideStats))

      xMixcloud.Add(New XElement("publishDate", pub.PublishDate))
      xMixcloud.Add(New XElement("publishTime", pub.PublishTimeType))

      ' Tags are written only when there are some. On reading, a missing element gives an empty
      ' list and leaves Tags at its default.
      If pub.Tags.Count > 0 Then
        xMixcloud.Add(New XElement("tags", New XCData(Join(pub.Tags.ToArray, "||||"))))
      End If

      xListenAgain.Add(xMixcloud)
    End If

    ' XElement.ToString omits the XML declaration, so it is prepended by hand. Encoding.UTF8 also
    ' writes a byte-order mark.
    Dim txt As String = "<?xml version=""1.0"" encoding=""UTF-8"" ?>"
    Try
      IO.File.WriteAllText(Me.Path, txt & Environment.NewLine & xListenAgain.ToString, System.Text.Encoding.UTF8)
      ' The flag is cleared only after the file is written; if the write throws, the flag stays
      ' set.
      Me.BeenEdited = False
    Catch ex As Exception
      Throw
    End Try

  End Sub

  ''' <summary>
  ''' Runs three independent regex checks in order, and a later match overwrites the type set by an
  ''' earlier one. A string matching none of them, including an empty one, leaves every start field
  ''' unchanged.
  ''' </summary>
  Private Sub GetLegacyStartDate(str As String)
    Dim dtstr As String
    Dim m As Match
    Dim dt As TimeSpan

    'NowdayT12:34:56 From Now allow for dots
    m = Regex.Match(str, NOWDAY_PATTERN, RegexOptions.IgnoreCase)
    If m.Success Then
      Me.StartTimeType = TimeEnum.Today
      ' Substring(7) skips the seven characters of "nowdayT", so the value is expected to begin
      ' with that prefix. For example, "NowdayT12:34:56" gives "12:34:56" and a StartTime of
      ' 12:34:56.
      dtstr = str.Substring(7)
      If TimeSpan.TryParse(dtstr, dt) Then Me.StartTime = dt
    End If

    'NOWDAY-1T12:34:56 Days before Now
    m = Regex.Match(str, NOWDAY_OFFSET_PATTERN, RegexOptions.IgnoreCase)
    If m.Success Then
      Me.StartTimeType = TimeEnum.Offset
      Dim strMatchPattern = "-\d{1,3}T"
      m = Regex.Match(str, strMatchPattern, RegexOptions.IgnoreCase)
      ' For "NOWDAY-3T06:00:00" the match is "-3T"; dropping the first and last characters leaves
      ' "3", so StartDayOffset becomes 3.
      If m.Success Then Me.StartDayOffset = CInt(Val(m.Value.Substring(1, m.Value.Length - 2)))

      ' The prefix contains no T, so the first T is the separator and "06:00:00" remains for the
      ' time.
      dtstr = str.Substring(str.IndexOf("T") + 1)
      If TimeSpan.TryParse(dtstr, dt) Then Me.StartTime = dt
    End If

    'Date Offset From Specific Date
    m = Regex.Match(str, DATE_PATTERN, RegexOptions.IgnoreCase)
    If m.Success Then
      Me.StartTimeType = TimeEnum.Custom
      Dim dat As Date
      Try
        ' The whole legacy string is parsed as the date. If parsing fails, StartDate becomes the
        ' current moment, but the time is still taken from the text below.
        dat = XmlConvert.ToDateTime(str, XmlDateTimeSerializationMode.Local)
      Catch ex As Exception
        dat = Now
      End Try
      Me.StartDate = dat

      ' In the yyyy-MM-ddTHH:mm:ss form the first T is the date-time separator, so only HH:mm:ss
      ' is parsed.
      dtstr = str.Substring(str.IndexOf("T") + 1)
      If TimeSpan.TryParse(dtstr, dt) Then Me.StartTime = dt
    End If
  End Sub

  ''' <summary>
  ''' Uses the same three checks and the same order as GetLegacyStartDate, but fills the End fields.
  ''' </summary>
  Private Sub GetLegacyEndDate(str As String)
    Dim dtstr As String
    Dim m As Match
    Dim dt As TimeSpan

    'NowdayT12:34:56 From Now allow for dots
    m = Regex.Match(str, NOWDAY_PATTERN, RegexOptions.IgnoreCase)
    If m.Success Then
      Me.EndTimeType = TimeEnum.Today
      dtstr = str.Substring(7)
      If TimeSpan.TryParse(dtstr, dt) Then Me.EndTime = dt
    End If

    'NOWDAY-1T12:34:56 Days before Now
    m = Regex.Match(str, NOWDAY_OFFSET_PATTERN, RegexOptions.IgnoreCase)
    If m.Success Then
      Me.EndTimeType = TimeEnum.Offset
      Dim strMatchPattern = "-\d{1,3}T"
      m = Regex.Match(str, strMatchPattern, RegexOptions.IgnoreCase)
      If m.Success Then Me.EndDayOffset = CInt(Val(m.Value.Substring(1, m.Value.Length - 2)))
      dtstr = str.Substring(str.IndexOf("T") + 1)
      If TimeSpan.TryParse(dtstr, dt) Then Me.EndTime = dt
    End If

    'Date Offset From Specific Date
    m = Regex.Match(str, DATE_PATTERN, RegexOptions.IgnoreCase)
    If m.Success Then
      Me.EndTimeType = TimeEnum.Custom
      Dim dat As Date
      Try
        dat = XmlConvert.ToDateTime(str, XmlDateTimeSerializationMode.Local)
      Catch ex As Exception
        dat = Now
      End Try
      Me.EndDate = dat

      dtstr = str.Substring(str.IndexOf("T") + 1)
      If TimeSpan.TryParse(dtstr, dt) Then Me.EndTime = dt
    End If
  End Sub

  ''' <summary>
  ''' Appends one timestamped line to LogFile, but only if the flag for this kind of message is on
  ''' and LogFile is not empty.
  ''' </summary>
  Public Sub AddToLogFile(ByVal message As String, ByVal isFailure As Boolean)
    ___BRDebug.EnterMethod(___BRDebug.DebugMode, message)
    Try
      Try
        If Not Me.LogFileOnFailure AndAlso isFailure Then Exit Sub
        If Not Me.LogFileOnSuccess AndAlso Not isFailure Then Exit Sub

        If String.IsNullOrEmpty(Me.LogFile) Then Exit Sub

        ' Creates the parent folder first, so AppendAllText does not fail on a missing directory.
        Dim Dir As String = My.Computer.FileSystem.GetParentPath(Me.LogFile)
        If Not IO.Directory.Exists(Dir) Then IO.Directory.CreateDirectory(Dir)

        ' Each line reads "short date, short time, message", formatted in the current culture.
        IO.File.AppendAllText(Me.LogFile, String.Format("{0} {1} {2}{3}", Now.ToShortDateString, Now.ToShortTimeString, message, Environment.NewLine))
      Catch ex As Exception
        ' Errors while writing the line are sent to ___BRDebug and do not reach the caller, so
        ' logging cannot hide the exception that Read is about to rethrow.
        ___BRDebug.AppendException(DebugMode.Normal, ex)
      End Try
    Finally
      ___BRDebug.ExitMethod()
    End Try
  End Sub

  ''' <summary>
  ''' Returns a new instance on every call, so changing one configuration's format cannot affect
  ''' another's.
  ''' </summary>
  Public Shared Function DefaultAudioFormat() As LoggingAudioFormat
    Return New LoggingAudioFormat() With {
          .Format = LoggingAudioFormat.FileFormat.Aac,
          .Frequency = LoggingAudioFormat.AudioFrequency.Freq_44100,
          .Channels = LoggingAudioFormat.AudioChannels.Stereo,
          .BitRate = LoggingAudioFormat.AudioBitRate.b_128
        }
  End Function

  ''' <summary>
  ''' Runs ReadInternal on a thread-pool thread. Any FormatException or load error surfaces when the
  ''' returned task is awaited.
  ''' </summary>
  Public Async Function ReadAsync() As Task
    Await Task.Run(AddressOf Me.ReadInternal)
  End Function

End Class
