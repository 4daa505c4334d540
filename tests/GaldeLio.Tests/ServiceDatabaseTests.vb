Imports System.Data.SqlClient
Imports System.IO
Imports GaldeLio.HardwareServiceCore5
Imports Microsoft.Win32

''' <summary>005's log, hardware and connection-settings calls that the recording service makes, over the SQL Server stand-in.</summary>
Public Class ServiceDatabaseTests
    Private Shared Function NewHardwareLog(name As String, root As String) As Tuple(Of Integer, Integer, Integer)
        Dim logId = LoggingDb.NewLog(name, root)
        ' A spare server first, so that server and line IDs differ.
        LoggingDb.Exec("INSERT INTO [HardwareServers] (Address, Description) VALUES ('127.0.0.2', 'Spare')")
        Dim serverId = CInt(LoggingDb.Exec("INSERT INTO [HardwareServers] (Address, Description) VALUES ('127.0.0.1', 'GPIO box'); SELECT CAST(SCOPE_IDENTITY() AS INT)"))
        Dim lineId = CInt(LoggingDb.Exec("INSERT INTO [HardwareSubs] (LogID, RemoteDeviceName, RemoteDeviceIndex, RemoteLineName, RemoteLineIndex, ServerID, LocalLineName, LocalColour) VALUES (@Log, 'Desk', 1, 'Input 4', 3, @Server, 'Mic live', -65536); SELECT CAST(SCOPE_IDENTITY() AS INT)",
                                         "@Log", logId, "@Server", serverId))
        Return Tuple.Create(logId, serverId, lineId)
    End Function

    <Fact>
    Public Sub StreamLoadReadsTheLogItsSettingsAndHardwareAndANewSegmentIsRecorded()
        ' A unique root on each run keeps this log's path from matching another test's log. The
        ' trailing slash matters: RootDirectory is compared with it as given, and GetLogIdFromPath
        ' below is given the root without it.
        Dim root = Path.Combine(Path.GetTempPath(), "stream-" & Guid.NewGuid().ToString("N")) & "/"
        Dim ids = NewHardwareLog("Studio B", root)
        LoggingDb.Exec("INSERT INTO [LogSettings] (LogID,Name,Value) VALUES (@Id,'SilenceDetector.PulseServerName','GPIO box')", "@Id", ids.Item1)
        Dim s As New MLCore5.Stream()
        ' LastError is the message shown if Load returns False.
        Assert.True(s.Load(LoggingDb.ConnectionString(), ids.Item1, True, True, True), s.LastError)
        Assert.Equal("Studio B", s.Name)
        Assert.Equal(root, s.RootDirectory)
        Assert.Equal("GPIO box", s.PulseHardwareServerName)
        ' Assert.Single fails unless exactly one connection comes back, so the spare server, which
        ' has no line for this log, must not appear.
        Dim connection = Assert.Single(s.Hardware.Connections)
        Assert.Equal({"127.0.0.1", "GPIO box"}, {connection.Server.Address, connection.Server.Description})
        Dim line = Assert.Single(connection.LineSubscriptions)
        Assert.Equal({"Mic live", "Input 4", "Desk"}, {line.LocalName, line.RemoteName, line.DeviceName})
        ' Reference is the HardwareSubs row ID. DeviceLineIndex and ServerDeviceIndex come from
        ' RemoteLineIndex 3 and RemoteDeviceIndex 1.
        Assert.Equal({3, 1, ids.Item3}, {line.DeviceLineIndex, line.ServerDeviceIndex, line.Reference})

        Dim ended = New Date(2026, 12, 15, 11, 0, 0)
        ' The segment starts one hour before it ends, and only the end is read back, as the log's
        ' last segment end time.
        SQLDatabase.InsertNewSegment(LoggingDb.ConnectionString(), s, root & "20261215/10/seg.wav", root & "20261215/10/seg.prv", ended.AddMinutes(-60), ended)
        Assert.True(SQLDatabase.LogHasSegments(LoggingDb.ConnectionString(), ids.Item1))
        Assert.Equal(ended, SQLDatabase.GetLastSegmentEndTimeUTC(LoggingDb.ConnectionString(), ids.Item1))
        ' The path is given upper-cased and without its trailing slash, so the lookup must match
        ' the stored root regardless of case and of that slash.
        Assert.Equal(ids.Item1, SQLDatabase.GetLogIdFromPath(LoggingDb.ConnectionString(), root.TrimEnd("/"c).ToUpper()))
        ' Log ID -1 matches no log, so Load returns False.
        Assert.False(New MLCore5.Stream().Load(LoggingDb.ConnectionString(), -1, True, False, False))
    End Sub

    <Fact>
    Public Sub HardwareEventsAreWrittenAgainstTheirLine()
        Dim ids = NewHardwareLog("Studio C", "/tmp/")
        Dim at = New Date(2026, 12, 15, 12, 30, 0)
        Dim server As New ServerInfo(ids.Item2, "127.0.0.1", "GPIO box", 12542)
        Dim e As New HardwareEventArgs With {.ClientKey = ids.Item2}
        e.Events.Add(New HardwareEvent With {.Server = server, .DeviceLineIndex = 3, .ServiceDeviceIndex = 1, .Timestamp = at})
        ' The second event's server has ID 0 and empty fields, and the single row below shows that
        ' only the first event is written.
        e.Events.Add(New HardwareEvent With {.Server = New ServerInfo(0, "", "", 0), .DeviceLineIndex = 3, .ServiceDeviceIndex = 1, .Timestamp = at})
        Assert.True(SQLDatabase.InsertHardwareEvents(ids.Item1, LoggingDb.ConnectionString(), e))
        Dim row = Assert.Single(LoggingDb.Rows("SELECT Description, Type, Source, StartTime, EndTime FROM [Events] WHERE LogID=@Id", "@Id", ids.Item1))
        ' The Description is the line's LocalName, the Type is Network as an integer, the Source
        ' is the HardwareSubs ID, and the start and end are both the event's timestamp. CObj makes
        ' each element Object so the array compares with the row.
        Assert.Equal({"Mic live", CObj(CInt([Event].EventTypeEnum.Network)), CObj(ids.Item3), CObj(at), CObj(at)}, row)
        Assert.Equal(1, SQLDatabase.HardwareLineHasEvents(LoggingDb.ConnectionString(), ids.Item1, ids.Item3))
        Assert.Equal(1, SQLDatabase.HardwareServerHasSubscriptions(LoggingDb.ConnectionString(), ids.Item2))
        ' Another log on the same server, device and line has a line of its own.
        Dim other = LoggingDb.NewLog("Studio C2", "/tmp/")
        Dim otherLine = CInt(LoggingDb.Exec("INSERT INTO [HardwareSubs] (LogID, RemoteDeviceName, RemoteDeviceIndex, RemoteLineName, RemoteLineIndex, ServerID) VALUES (@Log, 'Desk', 1, 'Input 4', 3, @Server); SELECT CAST(SCOPE_IDENTITY() AS INT)",
                                              "@Log", other, "@Server", ids.Item2))
        Assert.Equal(otherLine, SQLDatabase.GetHardwareSubId(LoggingDb.ConnectionString(), ids.Item2, other, 1, 3))
        ' The arguments are the connection, server ID, log ID, device index and line index.
        Assert.Equal(ids.Item3, SQLDatabase.GetHardwareSubId(LoggingDb.ConnectionString(), ids.Item2, ids.Item1, 1, 3))
    End Sub

    <Fact>
    Public Sub LogStatesAndSettingsAreKeptPerLog()
        Dim cs = LoggingDb.ConnectionString()
        Dim a = LoggingDb.NewLog("State A", "/tmp/a/"), b = LoggingDb.NewLog("State B", "/tmp/b/")
        Assert.True(SQLDatabase.EnableLog(cs, a))
        Assert.True(SQLDatabase.MarkLogAsDeleted(cs, b))
        Using conn As New SqlConnection(cs)
            conn.Open()
            ' GetLogsIdsWithState takes an open connection rather than a connection string, so one
            ' connection serves all three reads.
            Assert.Contains(a, SQLDatabase.GetLogsIdsWithState(conn, LogDbState.Enabled))
            Assert.Contains(b, SQLDatabase.GetLogsIdsWithState(conn, LogDbState.Deleted))
            ' A log marked deleted does not also appear among the enabled logs.
            Assert.DoesNotContain(b, SQLDatabase.GetLogsIdsWithState(conn, LogDbState.Enabled))
        End Using
        Assert.True(SQLDatabase.DisableLog(cs, a))
        Assert.True(SQLDatabase.LogNameExists(cs, "State A"))
        Assert.False(SQLDatabase.LogNameExists(cs, "No such log"))

        Dim db As New SQLDatabase(cs)
        ' Setting the same name twice succeeds and leaves the second value, so an existing setting
        ' is updated rather than duplicated.
        Assert.True(db.SetLogSetting(a, "DAB.Port", "9010"))
        Assert.True(db.SetLogSetting(a, "DAB.Port", "9011"))
        Assert.Equal("9011", db.GetLogSetting(a, "DAB.Port", "none"))
        ' A log without the setting gets the default passed as the third argument.
        Assert.Equal("none", db.GetLogSetting(b, "DAB.Port", "none"))
        ' Info settings are read and written through their own Set and Get pair, apart from
        ' ordinary settings.
        Assert.True(db.SetLogInfoSetting(a, "LastRun", "today"))
        Assert.Equal("today", db.GetLogInfoSetting(a, "LastRun", ""))
        ' The apostrophes check that values containing a quote reach SQL and come back intact.
        Assert.True(db.SetLogSetting(a, "Email.Subject", "Ann's log"))
        Assert.Equal("Ann's log", db.GetLogSetting(a, "Email.Subject", ""))
        Assert.True(db.SetLogInfoSetting(a, "LastRun", "Ann's day"))
        Assert.Equal("Ann's day", db.GetLogInfoSetting(a, "LastRun", ""))
    End Sub

    <Fact>
    Public Sub CatalogueFilterKeepsOnlyLogsItCanReach()
        Dim cs = LoggingDb.ConnectionString()
        Dim logId = LoggingDb.NewLog("Reachable", "/tmp/r/")
        ' This copies the working connection string, with the data source pointed at the local
        ' machine on a port from SmtpSink.FreePort, so this entry's server is not reachable.
        Dim unreachable As New SqlConnectionStringBuilder(cs) With {.DataSource = "127.0.0.1," & SmtpSink.FreePort()}
        Dim cat As New Catalogue()
        cat.Items.Add(New Catalogue.CatalogueEntry(logId, "Reachable", cs))
        ' logId plus 1000 names no log, so this entry is dropped even though its server is
        ' reachable.
        cat.Items.Add(New Catalogue.CatalogueEntry(logId + 1000, "No such log", cs))
        cat.Items.Add(New Catalogue.CatalogueEntry(logId, "No server", unreachable.ToString()))
        cat.Filter()
        ' Filter changes Items in place. Of the three entries, only the one with both a reachable
        ' server and an existing log remains.
        Assert.Equal({"Reachable"}, cat.Items.Select(Function(e) e.Name))
    End Sub

    <Fact>
    Public Sub ConnectionSettingsWrittenToTheRegistryReadBackAndConnect()
        ' A unique key under the current user's hive keeps runs apart. In the Finally block,
        ' passing False to DeleteSubKeyTree means a missing key raises no error.
        Dim key = "SOFTWARE\GaldeLioTests\" & Guid.NewGuid().ToString("N")
        Dim server = New SqlConnectionStringBuilder(StandInServer.ConnectionString()).DataSource
        Try
            ' The password contains a semicolon, which separates connection-string parts, so
            ' reading it back whole checks that it is stored and parsed without being split.
            Dim written As New SQLConnSettings With {.ServerNameInstance = server, .AuthenticationMode = SQLConnSettings.SQLAuthMode.SQLServer, .LoginName = "service", .Password = "pa;ss", .AdditionalParameters = "Connect Timeout=5"}
            Assert.True(written.WriteSettings(RegistryHive.CurrentUser, key))
            Dim read As New SQLConnSettings()
            Assert.True(read.ReadSettings(RegistryHive.CurrentUser, key))
            Assert.Equal({server, "service", "pa;ss"}, {read.ServerNameInstance, read.LoginName, read.Password})
            Assert.Equal(SQLConnSettings.SQLAuthMode.SQLServer, read.AuthenticationMode)
            Assert.Equal(written.AdvancedSettingsString, read.AdvancedSettingsString)
            LoggingDb.ConnectionString()
            Assert.True(read.TestConnection("MyriadLogging"))
            ' A subkey that was never written makes ReadSettings return False.
            Assert.False(New SQLConnSettings().ReadSettings(RegistryHive.CurrentUser, key & "\missing"))
        Finally
            Registry.CurrentUser.DeleteSubKeyTree(key, False)
        End Try
    End Sub

    <Fact>
    Public Sub OldStyleConnectionSettingsWithoutTheSubkeyAreRead()
        Dim key = "SOFTWARE\GaldeLioTests\" & Guid.NewGuid().ToString("N")
        Try
            ' Only one value, a full connection string, is written directly under the key, with no
            ' subkey beneath it.
            Using reg = Registry.CurrentUser.CreateSubKey(key)
                reg.SetValue("SQLServerConnection", "Data Source=oldserver;User ID=service;Password=secret")
            End Using
            Dim read As New SQLConnSettings()
            Assert.True(read.ReadSettings(RegistryHive.CurrentUser, key))
            ' Reading this form turns SQLEnabled on and takes the server and login from the
            ' string's Data Source and User ID.
            Assert.True(read.SQLEnabled)
            Assert.Equal({"oldserver", "service"}, {read.ServerNameInstance, read.LoginName})
        Finally
            Registry.CurrentUser.DeleteSubKeyTree(key, False)
        End Try
    End Sub
End Class

''' <summary>
''' Covers the round trip of Serialise and Deserialise, and ParseRecorderMessage on the recorder's
''' prefixed text lines.
''' </summary>
Public Class LoggingMessageTests
    <Fact>
    Public Sub AMessageSerialisesToTextAndBack()
        ' The text mixes accented letters, a symbol, a percent sign and a dash, so the round trip
        ' must keep characters beyond ASCII.
        Dim sent As New LoggingMessage(LoggingMessage.MessageType.TextMessage, "Café ♪ 100 % — ÿ") With {.LogReference = 12}
        Dim back = LoggingMessage.Deserialise(sent.Serialise())
        Assert.NotNull(back)
        ' MessagePrefix comes back as BRML5 even though the constructor was not given one.
        Assert.Equal({"Café ♪ 100 % — ÿ", "BRML5"}, {back.MessageText, back.MessagePrefix})
        Assert.Equal(LoggingMessage.MessageType.TextMessage, back.MessageID)
        Assert.Equal(12, back.LogReference)
        ' The timestamp set at construction must come back exactly equal.
        Assert.Equal(sent.Timestamp, back.Timestamp)
    End Sub

    <Fact>
    Public Sub ARecorderMessageTooShortOnceItsNullPaddingIsTrimmedGivesNothing()
        ' The eight trailing nulls are trimmed first. What remains is prefix and code with no
        ' text, which gives Nothing.
        Assert.Null(LoggingMessage.ParseRecorderMessage("BRML5 102" & New String(vbNullChar, 8)))
    End Sub

    <Fact>
    Public Sub RecorderMessagesParseOnlyWithThePrefixAndAKnownCodeAndOtherTypesDoNotDeserialise()
        ' The format is prefix, space, code, space, then text, and the trailing null is removed
        ' from MessageText.
        Dim msg = LoggingMessage.ParseRecorderMessage("BRML5 102 20261215/10/seg.wav" & vbNullChar)
        Assert.Equal(LoggingMessage.MessageType.NewSegment, msg.MessageID)
        Assert.Equal("20261215/10/seg.wav", msg.MessageText)
        ' A wrong prefix, a code outside the accepted set, or no text after the code each give
        ' Nothing.
        Assert.Null(LoggingMessage.ParseRecorderMessage("XXML5 102 20261215/10/seg.wav"))
        Assert.Null(LoggingMessage.ParseRecorderMessage("BRML5 101 too low"))
        Assert.Null(LoggingMessage.ParseRecorderMessage("BRML5 F08 too high"))
        Assert.Null(LoggingMessage.ParseRecorderMessage("BRML5 102"))
        Using stream As New MemoryStream
            ' A serialised List(Of String), which is not a LoggingMessage, makes Deserialise
            ' return Nothing.
            Call New Runtime.Serialization.Formatters.Binary.BinaryFormatter().Serialize(stream, New List(Of String) From {"x"})
            ' Code page 28591 is ISO-8859-1, which maps each byte to one character, so the
            ' stream's bytes pass into the string unchanged.
            Assert.Null(LoggingMessage.Deserialise(Text.Encoding.GetEncoding(28591).GetString(stream.ToArray())))
        End Using
    End Sub
End Class
