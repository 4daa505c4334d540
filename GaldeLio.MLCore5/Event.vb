' Records events as rows of an [Events] table through parameterized SQL, opening and disposing one
' connection per call. An instance is built with a connection string and its properties are filled
' in. Then either Insert writes a complete row, or WriteStart writes a row without an end time;
' both store the new row's identity in EventId. WriteEnd later uses that EventId to set the end
' time, so it must follow a write that succeeded. WriteAllEndTimes closes every row of one log
' that still lacks an end time, and failures are written to the debug log rather than thrown.
Imports GaldeLio.Common5

Public Class [Event]
  ' Description:   Represents Myriad events
  ''' <summary>
  ''' Stored in [Events].[Type] and seeded by name into [EventType]: values are fixed, and each
  ''' value has one name (callers use these names, not aliases).
  ''' </summary>
  Public Enum EventTypeEnum
    ''' <summary>
    ''' Each value after None is a distinct power of two, from 1 up to 2048.
    ''' </summary>
    None = 0
    Metadata = 1
    Silence = 2
    Hardware = 4
    ''' <summary>
    ''' An event from a hardware server line (InsertHardwareEvents).
    ''' </summary>
    Network = 8
    ''' <summary>
    ''' The TypeId of the [EventSubType] rows.
    ''' </summary>
    EventSubType = 16
    DeviceStatus = 32
    MajorEvent = 64
    ReadText = 128
    Automation = 256
    Stopped = 512
    Local = 1024
    VoiceTrack = 2048
  End Enum

  ''' <summary>
  ''' Stored in [Events].[SubType] and seeded by name into [EventSubType]. All (-1) stands for
  ''' every sub-type in the playback filters.
  ''' </summary>
  Public Enum EventSubTypeEnum
    All = -1
    None = 0
    ''' <summary>
    ''' These are plain codes, not bits: combining them with Or collides, since DAB Or AudioStream
    ''' gives 5, the NowPlaying code.
    ''' </summary>
    DAB = 1
    Twitter = 2
    AudioStream = 4
    NowPlaying = 5
    ApplicationStartup = 6
    DLLDependencies = 7
    SourceSwitch = 8
    MyriadLaunch = 9
    Weather = 10
    ShowSting = 11
    estStreaming = 12
    estPromo = 13
    estTestTone = 14
    estClip = 15
  End Enum

  ''' <summary>
  ''' The sub-types of Automation events.
  ''' </summary>
  Public Enum SubTypeEnum
    STFunction = 0
    STGaldeLioGSC = 1
    STExtRelay = 2
    STMIDITrigger = 3
  End Enum

  ''' <summary>
  ''' The constructor sets this connection string, and each instance method opens its own connection
  ''' with it; WriteAllEndTimes takes its own string instead.
  ''' </summary>
  Private mConnStr As String = ""

  Property LogId As Integer
  Public Property EventId As Int64
  Public Property Type As EventTypeEnum
  Public Property SubType As EventSubTypeEnum
  Public Property StartTimeUTC As Date
  Public Property EndTimeUTC As Date?
  Public Property Source As Integer
  Property Description As String
  ''' <summary>
  ''' The title and artist of a now-playing event ([Events].[Title], [Events].[Artist]).
  ''' </summary>
  Public Property Title As String = ""
  Public Property Artist As String = ""

  Sub New(ByVal connStr As String)
    mConnStr = connStr
    ' Description starts as "" so that Insert's Trim call has a string to work on when the caller
    ' never sets it.
    Description = ""
  End Sub
  Public Shared Function DescriptionFromSubType(ByVal subType As EventSubTypeEnum) As String
    ' Any sub-type other than the four listed keeps this empty result; for example, ShowSting
    ' gives "".
    DescriptionFromSubType = ""

    Select Case subType
      Case EventSubTypeEnum.DAB
        DescriptionFromSubType = "DAB"
      Case EventSubTypeEnum.Twitter
        DescriptionFromSubType = "Twitter"
      Case EventSubTypeEnum.AudioStream
        DescriptionFromSubType = "Internet Stream"
      Case EventSubTypeEnum.NowPlaying
        DescriptionFromSubType = "Now Playing"
    End Select
  End Function

   Public Function Insert() As Boolean

    ___BRDebug.EnterMethod(DebugMode.Normal)

    ' The result stays False if the SQL throws, because only the success path sets True.
    Insert = False

    ' A blank or whitespace-only description skips the database entirely; for example, "   " trims
    ' to length 0.
    If Me.Description.Trim.Length = 0 Then
      ___BRDebug.ExitMethod(DebugMode.Normal, "Not inserting event: Event Description is empty")
      Return False
    End If

    Dim ErrMsg As String
    Try
      Using cn = New SqlClient.SqlConnection(mConnStr)
        cn.Open()
        ' The XML literal's Value supplies the command text, and the embedded expression puts the
        ' database name into the USE statement. The trailing SELECT returns the identity of the
        ' row just inserted in this scope.
        Dim Sql = <Command>
                    USE <%= "MyriadLogging" %>;
                    INSERT INTO [Events] (LogId,Description,Title,Artist,Type,SubType,Source,StartTime, EndTime) VALUES (@LogId,@Description,@Title,@Artist,@Type,@SubType,@Source,@StartTime, @EndTime)
                    SELECT SCOPE_IDENTITY() AS NEWID FROM [Events]
                  </Command>
        Using cm As New SqlClient.SqlCommand(Sql.Value, cn)
          With cm.Parameters
            .Add(New SqlClient.SqlParameter("@LogId", LogId))
            ' Left caps the description at 255 characters; shorter strings pass through unchanged.
            .Add(New SqlClient.SqlParameter("@Description", Left(Description, 255)))
            .Add(New SqlClient.SqlParameter("@Title", Title))
            .Add(New SqlClient.SqlParameter("@Artist", Artist))
            .Add(New SqlClient.SqlParameter("@Type", CInt(Type)))
            .Add(New SqlClient.SqlParameter("@SubType", CInt(SubType)))
            .Add(New SqlClient.SqlParameter("@Source", Source))
            .Add(New SqlClient.SqlParameter("@StartTime", StartTimeUTC))
            ' A missing end time goes in as DBNull, so the column is written as SQL NULL, which
            ' WriteAllEndTimes later matches.
            .Add(New SqlClient.SqlParameter("@EndTime", If(EndTimeUTC.HasValue, CObj(EndTimeUTC.Value), DBNull.Value)))
          End With
          ' ExecuteScalar takes the first column of the first row, the new identity, and converts
          ' it to Int64. WriteEnd relies on this value.
          EventId = cm.ExecuteScalar
        End Using
      End Using
      Insert = True
      ErrMsg = $"Inserted event: Event ID:{EventId} LogID:{LogId} Description:{Description} Type:{Type} Subtype:{SubType} Source:{Source} Start:{ToFixedFormat(StartTimeUTC, DateFormatEnum.dfYYYYMMDDHHMMSSFFF)} End:{ToFixedFormat(EndTimeUTC, DateFormatEnum.dfYYYYMMDDHHMMSSFFF)}"
      ___BRDebug.Append(ErrMsg)
    Catch ex As Exception
      ErrMsg = $"Error inserting event: {ex.Message}"
      ___BRDebug.Append(ErrMsg)
    End Try
    ___BRDebug.ExitMethod(DebugMode.Normal)
  End Function
  ''' <summary>
  ''' Writes the row without EndTime, leaving the end to WriteEnd or WriteAllEndTimes. Unlike
  ''' Insert, it neither checks for a blank description nor shortens it, and it returns no success
  ''' flag.
  ''' </summary>
  Public Sub WriteStart()

   ___BRDebug.EnterMethod(DebugMode.Normal)

   Dim ErrMsg As String
    Try
      Using cn = New SqlClient.SqlConnection(mConnStr)
        cn.Open()
        Dim Sql = <Command>
                    USE <%= "MyriadLogging" %>;
                    INSERT INTO [Events] (LogId,Description,Title,Artist,Type,SubType,Source,StartTime) VALUES (@LogId,@Description,@Title,@Artist,@Type,@SubType,@Source,@StartTime)
                    SELECT SCOPE_IDENTITY() AS NEWID FROM [Events]
                  </Command>
        Using cm As New SqlClient.SqlCommand(Sql.Value, cn)
          With cm.Parameters
            .Add(New SqlClient.SqlParameter("@LogId", LogId))
            .Add(New SqlClient.SqlParameter("@Description", Description))
            .Add(New SqlClient.SqlParameter("@Title", Title))
            .Add(New SqlClient.SqlParameter("@Artist", Artist))
            .Add(New SqlClient.SqlParameter("@Type", CInt(Type)))
            .Add(New SqlClient.SqlParameter("@SubType", CInt(SubType)))
            .Add(New SqlClient.SqlParameter("@Source", Source))
            .Add(New SqlClient.SqlParameter("@StartTime", StartTimeUTC))
          End With
          EventId = cm.ExecuteScalar
        End Using
      End Using
      ' The end time is printed only when it has a value; otherwise an empty string is used.
      ErrMsg = $"Written event start: Event ID:{EventId} LogID:{LogId} Description:{Description} Type:{Type} Subtype:{SubType} Source:{Source} Start:{ToFixedFormat(StartTimeUTC, DateFormatEnum.dfYYYYMMDDHHMMSSFFF)} End:{If(EndTimeUTC.HasValue, ToFixedFormat(EndTimeUTC.Value, DateFormatEnum.dfYYYYMMDDHHMMSSFFF), String.Empty)}"
      ___BRDebug.Append(ErrMsg)
    Catch ex As Exception
      ErrMsg = $"Error inserting event: {ex.Message}"
      ___BRDebug.Append(ErrMsg)
    End Try
   ___BRDebug.ExitMethod(DebugMode.Normal)
  End Sub
  Public Sub WriteEnd(ByRef dtEndTimeUTC As Date)
    ' EventId is 0 until a write stores the identity, so an event that was never written, or whose
    ' write failed, is skipped without any logging.
    If EventId > 0 Then
      ' The end time is kept on the instance before the update, so it stays set even if the update
      ' fails.
      EndTimeUTC = dtEndTimeUTC

      ___BRDebug.EnterMethod(DebugMode.Normal)

      Dim ErrMsg As String
      Try
        Using cn = New SqlClient.SqlConnection(mConnStr)
          cn.Open()
          ' Only the row whose ID matches this instance's EventId is updated.
          Dim Sql = <Command>
                      USE <%= "MyriadLogging" %>;
                      UPDATE [Events] SET [EndTime] = @EndTime WHERE [ID] = @ID
                    </Command>
          Using cm As New SqlClient.SqlCommand(Sql.Value, cn)
            With cm.Parameters
              .Add(New SqlClient.SqlParameter("@ID", EventId))
              .Add(New SqlClient.SqlParameter("@EndTime", EndTimeUTC))
            End With
            cm.ExecuteNonQuery()
          End Using
        End Using
        ErrMsg = $"Written event end: Event ID:{EventId} LogID:{LogId} Description:{Description} Type:{Type} Subtype:{SubType} Source:{Source} Start:{ToFixedFormat(StartTimeUTC, DateFormatEnum.dfYYYYMMDDHHMMSSFFF)} End:{ToFixedFormat(EndTimeUTC, DateFormatEnum.dfYYYYMMDDHHMMSSFFF)}"
        ___BRDebug.Append(ErrMsg)
      Catch ex As Exception
        ErrMsg = "Error writing end time for event ID " & EventId & " : " & ex.Message
        ___BRDebug.Append(ErrMsg)
      End Try
      ___BRDebug.ExitMethod(DebugMode.Normal)
    End If
  End Sub
  ''' <summary>
  ''' Closes every event of the given log whose EndTime is still NULL, giving them all the same end
  ''' time; rows that already have an end time keep it. No instance is needed, and only failures are
  ''' logged.
  ''' </summary>
  Public Shared Sub WriteAllEndTimes(ByRef LogId As Integer, ByRef dtEndTimeUTC As Date, ByRef connStr As String)

    ___BRDebug.EnterMethod(DebugMode.Normal)

    Dim ErrMsg As String
    Try
      Using cn = New SqlClient.SqlConnection(connStr)
        cn.Open()
        Dim Sql = <Command>
                    USE <%= "MyriadLogging" %>;
                    UPDATE [Events] SET [EndTime] = @EndTime WHERE [LogId] = @LogId AND [EndTime] IS NULL
                  </Command>
        Using cm As New SqlClient.SqlCommand(Sql.Value, cn)
          With cm.Parameters
            .Add(New SqlClient.SqlParameter("@LogId", LogId))
            .Add(New SqlClient.SqlParameter("@EndTime", dtEndTimeUTC))
          End With
          cm.ExecuteNonQuery()
        End Using
      End Using
    Catch ex As Exception
      ErrMsg = "Error writing all end times: " & ex.Message
      ___BRDebug.Append(ErrMsg)
    End Try
    ___BRDebug.ExitMethod(DebugMode.Normal)
  End Sub
End Class
