' Reads and writes the logging database on SQL Server: log state, segments, events, notifications,
' hardware line subscriptions, per-log settings and the schema itself. Most shared methods open a
' fresh SqlConnection from a passed connection string, run one command, log any exception through
' ___BRDebug and return a fixed fallback value instead of throwing. Instance methods use the
' Connection property, and several of them record failures in mstrLastError for LastError. Setup
' runs Create to make the empty database and then Validate, which reads the stored version and,
' when it is older than 5.63 or unreadable, creates or alters each table in a fixed order on one
' connection before stamping the version. Hardware events reach the Events table through a lookup
' that maps each event's server, device and line to its HardwareSubs row. Queries that start with
' USE select the logging database themselves, while the rest run in whatever database the
' connection string names.
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Transactions
Imports GaldeLio.Common5
Imports GaldeLio.OpusAudio5

Public Class SQLDatabase
    ''' <summary>
    ''' Values are written as integers into Notification.Type by InsertNotification, so the numbers
    ''' of existing members must stay fixed once rows exist; a new kind only needs a new number.
    ''' </summary>
    Public Enum NotificationType
        Unknown = 0
        UnexpectedRecorderTermination = 1
        LowDiskSpace = 2
        AudioDevice = 3
        LogProcessorStarted = 4
        LogProcessorCompleted = 5
        LogProcessorArchivedFile = 6
        LogProcessorStandardisedFile = 7
        LogProcessorDeletedFile = 8
    End Enum

#Region "Properties"
    Public Property InstanceName As String = ""
    ''' <summary>
    ''' Connection string used by the instance methods: DatabaseExists, Create, Validate,
    ''' CreateTableIndex, GetHardwareServers, GetHardwareSubs and the settings readers and writers.
    ''' The shared methods take their own string instead.
    ''' </summary>
    Public Property Connection As String = ""
#End Region

#Region "Constructor"
    ''' <summary>
    ''' Only stores the string. No connection is opened until a method runs, so a bad string first
    ''' shows up as a failed call; DatabaseExists, for example, then reports False and sets
    ''' LastError.
    ''' </summary>
    Public Sub New(ByRef serverConnection As String)
        Connection = serverConnection
    End Sub
#End Region

#Region "Private vars"
    ''' <summary>
    ''' Backing field for LastError. DatabaseExists, Create and each private table validator clear
    ''' it on entry. Those methods, Validate and SetLogSettings set it to the exception message when
    ''' they fail. Other methods leave it untouched, so read it straight after the call of interest.
    ''' </summary>
    Private mstrLastError As String = ""
#End Region

#Region "Properties"

    Public ReadOnly Property LastError As String
        Get
            Return mstrLastError
        End Get
    End Property

#End Region


    ''' <summary>
    ''' Creates a SQL login with the given name if none exists, then a matching user in the logging
    ''' database that has read-only data access through db_datareader. The caller owns the open
    ''' connection. The USE statements change that connection's current database, and the change
    ''' outlasts this call. The result is declared As Object, so callers receive a boxed True only
    ''' when the batch completed; any failure is logged and a boxed False is returned.
    ''' </summary>
    Public Shared Function CreateDatabaseUser(ByRef conn As SqlConnection, ByRef Username As String)
        Call ___BRDebug.EnterMethod()
        Dim functionReturnValue As Object = False

        Try
            ' Closing brackets are doubled so the name cannot end the bracketed identifier early.
            ' For example, a]b becomes [a]]b] in the batch, which SQL Server reads back as the
            ' login name a]b.
            Dim safeUsername As String = Replace(Username, "]", "]]")
            ' The XML literal only carries the batch text. cmd.Value returns the element's text
            ' with the embedded name in place, so characters such as & or < in the name reach SQL
            ' as typed.
            Dim cmd As XElement = <Command>
                        USE [master];
                        IF NOT EXISTS(SELECT loginname FROM master.dbo.syslogins WHERE name = @LoginName)
                        BEGIN
                        CREATE LOGIN [<%= safeUsername %>] WITH PASSWORD=N'PASSWORD_PLACEHOLDER', DEFAULT_DATABASE=[master], CHECK_EXPIRATION=OFF, CHECK_POLICY=OFF
                        USE [MyriadLogging]
                        CREATE USER [<%= safeUsername %>] FOR LOGIN [<%= safeUsername %>]
                        USE [MyriadLogging]
                        ALTER ROLE [db_datareader] ADD MEMBER [<%= safeUsername %>]
                        END
                          </Command>

            ' Only the command is disposed here; the connection stays open and belongs to the
            ' caller.
            Using sqlCmd As New SqlCommand(cmd.Value, conn)
                ' The existence test compares the unescaped name as a parameter value, while the
                ' identifiers use the escaped form; both refer to the same login.
                sqlCmd.Parameters.AddWithValue("@LoginName", Username)
                ' If the login already exists, the whole BEGIN…END block is skipped, including the
                ' user and role steps.
                sqlCmd.ExecuteNonQuery()
            End Using
            ' Reached only after ExecuteNonQuery returns, so True means the whole batch ran
            ' without an error.
            functionReturnValue = True
        Catch ex As Exception
            Call ___BRDebug.AppendException(DebugMode.Normal, ex)
        End Try

        Call ___BRDebug.ExitMethod()
        Return functionReturnValue
    End Function

#Region "Methods"

    ''' <summary>
    ''' This method retrieves the last logged time of a segment.
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function GetLastSegmentEndTimeUTC(ByRef connStr As String, ByRef logId As Integer) As Date
        ' Returns the latest EndTime stored among the log's segments. The query has no USE, so
        ' connStr must already name the logging database as its initial catalog. Exceptions are
        ' swallowed without logging and leave the fallback below in place.
        Call ___BRDebug.EnterMethod(DebugMode.Normal)
        ' Fallback used when the connection or the query throws: the current time in UTC.
        Dim functionReturnValue As Date = Date.Now.ToUniversalTime

        Try
            Using connDatabase As New SqlConnection(connStr)
                connDatabase.Open()

                ' Sorting EndTime descending and taking TOP 1 yields the single latest end, and
                ' the LogId parameter keeps out segments of other logs.
                Dim sql As String = "SELECT TOP 1 [EndTime] FROM [Segment] WHERE [LogId]= @LogId ORDER BY [EndTime] DESC"
                Using sqlCmd As New SqlCommand(sql, connDatabase)
                    sqlCmd.Parameters.AddWithValue("@LogId", logId)
                    ' The scalar is converted to Date by late conversion on assignment. No UTC
                    ' conversion happens here, so the stored value is returned as it was stored.
                    functionReturnValue = sqlCmd.ExecuteScalar
                End Using
            End Using

        Catch ex As Exception

        End Try
        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Gets the last set streamtype
    ''' </summary>
    ''' <param name="connStr"></param>
    ''' <param name="LogId"></param>
    ''' <returns></returns>
    Public Shared Function GetStreamType(ByRef connStr As String, ByRef LogId As Integer) As LoggingAudioFormat.StreamType
        ' Reads the StreamType column of one Log row. When opening or querying fails, the
        ' Soundcard member set below is returned instead.
        Call ___BRDebug.EnterMethod(DebugMode.Normal)

        Dim functionReturnValue As LoggingAudioFormat.StreamType = LoggingAudioFormat.StreamType.Soundcard

        Try

            Using connDatabase As New SqlConnection(connStr)
                connDatabase.Open()
                ' The log ID is concatenated as its decimal text. The leading USE selects the
                ' logging database whatever catalog the connection string names.
                Using cmd As New SqlCommand("USE MyriadLogging;SELECT [StreamType] FROM [Log] WHERE ID = " & LogId, connDatabase)
                    functionReturnValue = cmd.ExecuteScalar
                End Using
            End Using

        Catch ex As Exception
            Call ___BRDebug.Append("Exception in GetStreamType: " & ex.Message)
        End Try

        Call ___BRDebug.ExitMethod(DebugMode.Normal)

        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Returns the StartTime of the log's earliest segment, or Nothing when the log has no segments
    ''' or the query fails, so callers must test HasValue. It is an instance method but reads no
    ''' instance state.
    ''' </summary>
    Public Function GetEarliestSegmentTime(ByRef connStr As String, ByRef LogID As Integer) As DateTime?
        Call ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim functionReturnValue As DateTime?

        Try
            Using connDatabase As New SqlConnection(connStr)
                connDatabase.Open()

                ' An ascending ORDER BY with TOP 1 picks the earliest start. LogID and the two
                ' time columns are also the key of the Segment index that ValidateSegmentTable
                ' builds.
                Dim sql As String = "USE MyriadLogging;SELECT TOP 1 [StartTime] FROM [Segment] WHERE [LogId]=" & LogID & " ORDER BY [StartTime]"
                Using sqlCmd As New SqlCommand(sql, connDatabase)
                    Using sqlReader As SqlDataReader = sqlCmd.ExecuteReader
                        ' HasRows separates an empty result, which returns Nothing, from the
                        ' single row that Read then positions on.
                        If sqlReader.HasRows Then
                            sqlReader.Read()
                            ' DirectCast needs the column to arrive as a DateTime, which holds for
                            ' the DATETIME2 NOT NULL StartTime column that ValidateSegmentTable
                            ' creates.
                            functionReturnValue = DirectCast(sqlReader.Item("StartTime"), DateTime)
                        Else
                            functionReturnValue = Nothing
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Call ___BRDebug.Append("Exception in GetEarliestSegmentTime: " & ex.Message)
            functionReturnValue = Nothing
        End Try
        Call ___BRDebug.ExitMethod(DebugMode.Normal)
        Return functionReturnValue
    End Function


    ''' <summary>
    ''' Finds the HardwareSubs row ID for one line of one device on one hardware server within a
    ''' log. All four values must match. If several rows match, the first row the reader returns is
    ''' used, because the query has no ORDER BY.
    ''' </summary>
    Public Shared Function GetHardwareSubId(ByRef connStr As String, ByRef ServerId As Integer, ByRef LogId As Integer, ByRef DeviceIndex As Integer, ByRef LineIndex As Integer) As Integer
        Call ___BRDebug.EnterMethod(DebugMode.Normal)
        ' Returns 0 when no subscription of the log matches the server, device and line, or on error.
        Dim functionReturnValue As Integer = 0

        Try
            Using connDatabase As New SqlConnection(connStr)
                connDatabase.Open()

                Dim sql As String = "USE MyriadLogging;SELECT [ID] FROM [HardwareSubs] WHERE [ServerId] = @ServerId " &
                                    "AND [RemoteDeviceIndex]= @RemoteDeviceIndex AND [RemoteLineIndex] = @RemoteLineIndex AND [LogId] = @LogId"
                Using sqlCmd As New SqlCommand(sql, connDatabase)
                    ' Parameters are bound by name, so the order they are added in need not follow
                    ' the SQL text.
                    With sqlCmd.Parameters
                        .AddWithValue("@ServerId", ServerId)
                        .AddWithValue("@LogId", LogId)
                        .AddWithValue("@RemoteDeviceIndex", DeviceIndex)
                        .AddWithValue("@RemoteLineIndex", LineIndex)
                    End With
                    Using sqlReader As SqlDataReader = sqlCmd.ExecuteReader
                        If sqlReader.Read Then
                            ' Val turns the ID into a Double, which is narrowed back to Integer on
                            ' assignment.
                            functionReturnValue = Val(sqlReader("ID"))
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Call ___BRDebug.Append("Exception in GetHardwareSubId: " & ex.Message)
        End Try
        Call ___BRDebug.ExitMethod(DebugMode.Normal)
        Return functionReturnValue
    End Function


    ''' <summary>
    ''' Returns the next value for a DAB port that should be assigned to new or updating DAB Log
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function GetNextDABPort(ByRef connStr As String) As Integer
        ' Proposes a port for a DAB log: one more than the largest DAB.Port value stored across
        ' all logs, or 4001 when none exists or the query fails. The value is only computed here,
        ' not written, so it stays unused only until some log saves it.
        Call ___BRDebug.EnterMethod(DebugMode.Normal)
        ' Starting port returned when no log has a DAB.Port setting yet.
        Dim functionReturnValue As Integer = 4001

        Try
            Using connDatabase As New SqlConnection(connStr)
                connDatabase.Open()

                ' Value is an NVARCHAR column, so MAX compares the stored text. Only Name is
                ' filtered, so the rows of every log take part; from "4005" and "4010" it picks
                ' "4010".
                Dim sql As String = "USE MyriadLogging;SELECT MAX([Value]) AS MAXDAB FROM [LogSettings] WHERE [Name] = @Name"
                Using sqlCmd As New SqlCommand(sql, connDatabase)
                    sqlCmd.Parameters.AddWithValue("@Name", "DAB.Port")
                    Using sqlReader As SqlDataReader = sqlCmd.ExecuteReader
                        If sqlReader.Read Then
                            'returning record
                            'this checks if max value is greater than zero. Usually we expect one UDP data
                            If Val(sqlReader("MAXDAB") & "") > 0 Then
                                ' Worked example: a stored maximum of "4010" gives Val 4010, plus
                                ' 1, so 4011 is returned.
                                functionReturnValue = Val(sqlReader("MAXDAB")) + 1
                            Else
                                functionReturnValue = 4001
                            End If
                        End If
                    End Using
                End Using
            End Using

        Catch ex As Exception
            Call ___BRDebug.Append("Exception in GetNextDABPort: " & ex.Message)
        End Try
        Call ___BRDebug.ExitMethod(DebugMode.Normal)
        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Returns the next value for a now playing port that can be applied to a new Log
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function GetNextNowPlayingPort(ByRef connStr As String) As Integer
        ' Applies the same scheme as GetNextDABPort to the NowPlayingMetadata.Port setting,
        ' starting at 5001. A NULL maximum or a failed query gives 5001, and a maximum of "5003"
        ' gives 5004. Failures here are traced through AppendException rather than Append.
        Call ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim functionReturnValue As Integer = 5001

        Try
            Using connDatabase As New SqlConnection(connStr)
                connDatabase.Open()

                Dim sql As String = "USE MyriadLogging;SELECT MAX([Value]) AS MAXNP FROM [LogSettings] WHERE [Name] = @Name"
                Using sqlCmd As New SqlCommand(sql, connDatabase)
                    sqlCmd.Parameters.AddWithValue("@Name", "NowPlayingMetadata.Port")
                    Using sqlReader As SqlDataReader = sqlCmd.ExecuteReader
                        If sqlReader.Read Then
                            'returning record
                            'this checks if max value is greater than zero. Usually we expect one UDP data
                            If Val(sqlReader("MAXNP") & "") > 0 Then
                                functionReturnValue = Val(sqlReader("MAXNP")) + 1
                            Else
                                functionReturnValue = 5001
                            End If
                        End If
                    End Using
                End Using
            End Using

        Catch ex As Exception
            Call ___BRDebug.AppendException(DebugMode.Normal, ex)
        End Try
        Call ___BRDebug.ExitMethod(DebugMode.Normal)
        Return functionReturnValue
    End Function

    'checks to see if metadata has changed
    Public Shared Function LogMetadataHasChanged(ByRef connStr As String, ByRef ev As [Event]) As Boolean
        ' Compares an incoming event with the latest stored event of the same log, type, subtype
        ' and source, so that repeated identical metadata can be told apart from new metadata.
        Call ___BRDebug.EnterMethod(DebugMode.Normal)
        ' Starts as True. With no earlier matching event, or when the query fails, the event is
        ' reported as changed.
        Dim functionReturnValue As Boolean = True

        Try
            Using connDatabase As New SqlConnection(connStr)
                connDatabase.Open()
                Dim sql As String
                ' The highest ID is taken as the latest row, because ID is the table's identity
                ' column and grows with each insert.
                sql = "USE MyriadLogging;SELECT TOP 1 [Description] FROM [Events] WHERE [Type]=@Type AND [Source]=@Source AND " &
                    "[SubType]=@SubType AND [LogID]=@LogId ORDER BY [ID] DESC"

                Using dbQuery As New SqlCommand(sql, connDatabase)
                    'Parameters
                    With dbQuery.Parameters
                        .Add(New SqlParameter("@LogId", ev.LogId))
                        .Add(New SqlParameter("@Type", CInt(ev.Type)))
                        .Add(New SqlParameter("@SubType", CInt(ev.SubType)))
                        .Add(New SqlParameter("@Source", ev.Source))

                    End With

                    'Perform query
                    Using sqlOutput As SqlDataReader = dbQuery.ExecuteReader
                        ' With no earlier event, Read returns False and the True default stands.
                        If sqlOutput.Read Then
                            'Comparing the metadata item with last log value. Take only if not same
                            If sqlOutput("Description") & "" = ev.Description Then
                                functionReturnValue = False
                            End If
                        End If
                    End Using
                End Using
            End Using

        Catch ex As Exception
            Call ___BRDebug.Append("Exception in LogMetadataHasChanged: " & ex.Message)
        End Try

        Call ___BRDebug.ExitMethod(DebugMode.Normal)
        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Reports whether the log has at least one segment. TOP 1 keeps the read to one row, and any
    ''' failure reports False.
    ''' </summary>
    Public Shared Function LogHasSegments(ByRef connStr As String, ByRef LogId As Integer) As Boolean
        Call ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim functionReturnValue As Boolean
        Try
            Using connDatabase As New SqlConnection(connStr)
                connDatabase.Open()
                Dim sql As String
                sql = "USE MyriadLogging;SELECT TOP 1 * FROM [Segment] WHERE [LogId]=" & LogId

                Using dbQuery As New SqlCommand(sql, connDatabase)
                    Using sqlOutput As SqlDataReader = dbQuery.ExecuteReader
                        ' HasRows is read without calling Read; TOP 1 already bounds the result to
                        ' at most one row.
                        functionReturnValue = sqlOutput.HasRows
                    End Using
                End Using
            End Using

        Catch ex As Exception
            functionReturnValue = False
            Call ___BRDebug.Append("Exception in LogHasSegments: " & ex.Message)
        End Try

        Call ___BRDebug.ExitMethod(DebugMode.Normal)
        Return functionReturnValue
    End Function


    'returns set of log Ids with same dB state
    Public Shared Function GetLogsIdsWithState(ByVal conn As SqlConnection, ByVal LogDBState As Integer) As List(Of Integer)
        ' Collects the IDs of logs whose RequestedState equals the given value. It runs on the
        ' caller's open connection and leaves it open. Its USE switches that connection to the
        ' logging database for later commands too. If reading fails part way, the IDs read so far
        ' are returned.
        Call ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim lstOut As New List(Of Integer)

        Try

            Dim sql As String
            sql = "USE MyriadLogging;SELECT ID FROM [Log] WHERE [RequestedState] = " & LogDBState
            Using dbQuery As New SqlCommand(sql, conn)

                Using sqlOutput As SqlDataReader = dbQuery.ExecuteReader
                    While sqlOutput.Read()
                        ' The ID column value is converted to Integer as it is added to the list.
                        lstOut.Add(sqlOutput("ID"))
                    End While
                End Using
            End Using


        Catch ex As Exception
            Call ___BRDebug.Append("Exception in GetLogIdsWithState: " & ex.Message)
        End Try
        Call ___BRDebug.ExitMethod(DebugMode.Normal)
        Return lstOut
    End Function

    'enables the log
    Public Shared Function EnableLog(ByRef connstr As String, ByRef LogId As Integer) As Boolean
        ' Sets RequestedState to 1. The row count from ExecuteNonQuery is not checked, so an ID
        ' with no matching row still returns True; False means only that the connection or the
        ' command failed.
        Call ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim functionReturnValue As Boolean

        Try
            Using connDatabase As New SqlConnection(connstr)
                connDatabase.Open()
                Dim sql As String
                sql = "USE MyriadLogging;UPDATE [Log] SET [RequestedState]=1 WHERE [ID] = " & LogId
                Using dbQuery As New SqlCommand(sql, connDatabase)
                    dbQuery.ExecuteNonQuery()
                    functionReturnValue = True
                End Using
            End Using

        Catch ex As Exception
            Call ___BRDebug.Append(ex.Message)
            functionReturnValue = False
        End Try

        Call ___BRDebug.ExitMethod(DebugMode.Normal)
        Return functionReturnValue
    End Function

    'disables the log
    Public Shared Function DisableLog(ByRef connstr As String, ByRef LogId As Integer) As Boolean
        ' Counterpart of EnableLog that writes 0. The same rule holds: True even when no row has
        ' the ID.
        Call ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim functionReturnValue As Boolean

        Try
            Using connDatabase As New SqlConnection(connstr)
                connDatabase.Open()
                Dim sql As String
                sql = "USE MyriadLogging;UPDATE [Log] SET [RequestedState]=0 WHERE [ID] = " & LogId
                Using dbQuery As New SqlCommand(sql, connDatabase)
                    dbQuery.ExecuteNonQuery()
                End Using
                functionReturnValue = True
            End Using

        Catch ex As Exception
            Call ___BRDebug.Append(ex.Message)
            functionReturnValue = False
        End Try

        Call ___BRDebug.ExitMethod(DebugMode.Normal)
        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Writes LogDatabaseState.Deleted into RequestedState instead of removing the row.
    ''' GetLogNamesAndIds skips logs in that state, while this method leaves the row and its
    ''' segments in place.
    ''' </summary>
    Public Shared Function MarkLogAsDeleted(ByRef connstr As String, ByRef LogId As Integer) As Boolean
        Call ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim functionReturnValue As Boolean

        Try
            Using connDatabase As New SqlConnection(connstr)
                connDatabase.Open()
                Dim sql As String
                sql = "USE MyriadLogging;UPDATE [Log] SET [RequestedState]=" & LogDatabaseState.Deleted & " WHERE [ID] = " & LogId
                Using dbQuery As New SqlCommand(sql, connDatabase)
                    dbQuery.ExecuteNonQuery()
                End Using
                functionReturnValue = True
            End Using

        Catch ex As Exception
            Call ___BRDebug.Append(ex.Message)
            functionReturnValue = False
        End Try

        Call ___BRDebug.ExitMethod(DebugMode.Normal)
        Return functionReturnValue
    End Function
    ''' <summary>
    ''' Removes only the HardwareServers row and returns 0, or -1 when the command fails.
    ''' HardwareSubs rows that point at this server are not touched; HardwareServerHasSubscriptions
    ''' tells whether any exist.
    ''' </summary>
    Public Shared Function DeleteHardwareServer(ByRef connStr As String, ByRef ServerId As Integer) As Integer
        Call ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim functionReturnValue As Integer

        Try
            Using connDatabase As New SqlConnection(connStr)
                connDatabase.Open()
                Dim sql As String
                sql = "USE MyriadLogging;DELETE FROM [HardwareServers] WHERE [ID] = " & ServerId
                Using dbQuery As New SqlCommand(sql, connDatabase)
                    dbQuery.ExecuteNonQuery()
                End Using
                functionReturnValue = 0
            End Using

        Catch ex As Exception
            Call ___BRDebug.Append(ex.Message)
            functionReturnValue = -1
        End Try

        Call ___BRDebug.ExitMethod(DebugMode.Normal)
        Return functionReturnValue
    End Function
    ''' <summary>
    ''' Returns HardwareServiceCore5.Connections object
    ''' </summary>
    ''' <param name="ConnStr"></param>
    ''' <param name="LogId"></param>
    ''' <returns></returns>
    Public Function LoadHardware(ByRef ConnStr As String, ByRef LogId As Integer) As HardwareServiceCore5.Connections
        ' Opens a connection for the overload below and closes it when that returns. If opening
        ' fails, an empty Connections object is returned, so callers always receive a non-null
        ' result.
        Call ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim functionReturnValue As HardwareServiceCore5.Connections

        Try
            Using conn As New SqlConnection(ConnStr)
                conn.Open()
                functionReturnValue = LoadHardware(conn, LogId)
            End Using
        Catch ex As Exception
            Call ___BRDebug.Append(ex.Message)
            functionReturnValue = New HardwareServiceCore5.Connections
        End Try

        Call ___BRDebug.ExitMethod(DebugMode.Normal)
        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Builds one log's set of hardware connections in two passes over the caller's open
    ''' connection. The first pass reads the distinct servers referenced by the log's HardwareSubs
    ''' rows; the second reads, per server, that log's line subscriptions. Each server yields one
    ''' Connection whose lines carry colour and UI flags. The queries have no USE, so the connection
    ''' must already be in the logging database. Each reader is closed before the next command runs
    ''' on the same connection.
    ''' </summary>
    Public Function LoadHardware(ByRef Conn As SqlConnection, ByRef LogId As Integer) As HardwareServiceCore5.Connections
        Call ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim functionReturnValue As New HardwareServiceCore5.Connections
        Try
            Dim bHasResults As Boolean = False
            Dim serverList As New List(Of HardwareServiceCore5.ServerInfo)
            Dim si As HardwareServiceCore5.ServerInfo
            Dim hcsi As HardwareServiceCore5.Connection
            Dim cls As HardwareServiceCore5.ClientLineSubscription
            Dim uiInfo As SQLDatabase.HardwareLineUiInfo


            'Get Unique Servers for the Log
            Using cmd As New SqlCommand("SELECT * FROM [HardwareServers] WHERE ID IN" _
                              & " (SELECT DISTINCT [ServerID] FROM [HardwareSubs] WHERE [LogID]=" & LogId & ")", Conn)
                ' The subquery limits servers to those with at least one subscription row for this
                ' log; HardwareServers rows without subscriptions are never loaded.
                Using sqlOutput As SqlDataReader = cmd.ExecuteReader

                    'reading servers
                    If sqlOutput.HasRows Then
                        While sqlOutput.Read()
                            si = New HardwareServiceCore5.ServerInfo
                            With si
                                .Reference = sqlOutput("ID")
                                .Description = sqlOutput("Description") & ""
                                .Address = sqlOutput("Address") & ""
                            End With
                            serverList.Add(si)
                        End While

                        ' Set only when at least one server row came back. Otherwise the second
                        ' pass is skipped and the empty Connections object is returned.
                        bHasResults = True
                    End If
                End Using
            End Using


            'Get Hardware Subs for each server
            If bHasResults = True Then
                ' Reuses the si variable declared above as the loop variable.
                For Each si In serverList
                    ' The RIGHT JOIN supplies the log's GUID on each row. The WHERE on ServerID
                    ' and Log.ID keeps only subscription rows of this log on this server.
                    Using cmd As New SqlCommand("SELECT [Log].[GUID] AS LOGGUID,[HardwareSubs].* FROM [HardwareSubs]" _
                                   & " RIGHT JOIN [Log] ON [HardwareSubs].[LogId] = [Log].[ID] WHERE [ServerID]=" & si.Reference _
                                   & " AND [Log].[ID]=" & LogId, Conn)
                        Using sqlOutput As SqlDataReader = cmd.ExecuteReader
                            'creating hardware connection object to add to Hw connections object
                            hcsi = New HardwareServiceCore5.Connection("")
                            With hcsi
                                .AutoSubscribeToLines = False
                                .Server = si
                                ' ClientKey carries the HardwareServers ID. InsertHardwareEvents
                                ' passes e.ClientKey back into its lookup as that same ID, so the
                                ' two must agree.
                                .ClientKey = si.Reference
                            End With
                            While sqlOutput.Read
                                ' Assigned on every row, although all rows of this query carry the
                                ' same log GUID.
                                hcsi.ConnectionReference = sqlOutput("LOGGUID") & ""
                                cls = New HardwareServiceCore5.ClientLineSubscription
                                With cls
                                    ' Reference is the HardwareSubs row ID. InsertHardwareEvents
                                    ' writes this same ID into Events.Source for network events.
                                    .Reference = Val(sqlOutput("ID"))
                                    .DeviceLineIndex = Val(sqlOutput("RemoteLineIndex") & "")
                                    .LocalName = sqlOutput("LocalLineName") & ""
                                    .RemoteName = sqlOutput("RemoteLineName") & ""
                                    .ServerDeviceIndex = Val(sqlOutput("RemoteDeviceIndex") & "")
                                    .DeviceName = sqlOutput("RemoteDeviceName") & ""
                                    ' LocalColour is stored as a packed ARGB integer. A NULL
                                    ' becomes "", and Val gives 0.
                                    .Colour = Drawing.Color.FromArgb(Val(sqlOutput("LocalColour") & ""))
                                    ' An alpha of 0 is replaced by opaque white. For example, 0
                                    ' (from NULL) and 16711680, whose top byte is 0, both become
                                    ' white, while -16776961 has alpha 255 and keeps its colour.
                                    If .Colour.A = 0 Then .Colour = Drawing.Color.FromArgb(255, 255, 255, 255)
                                    .Parent = hcsi

                                    'adding UI information
                                    uiInfo = New SQLDatabase.HardwareLineUiInfo
                                    ' Any nonzero stored value counts as enabled. NULL reads as 0,
                                    ' so it counts as disabled.
                                    uiInfo.CaptureEnabled = Not (Val(sqlOutput("CaptureEnabled") & "") = 0)
                                    uiInfo.DisplayInPlaybackEnabled = Not (Val(sqlOutput("DisplayEnabled") & "") = 0)
                                    uiInfo.DisplayIndex = Val(sqlOutput("DisplayIndex") & "")
                                    ' The UI flags travel in Tag. GetHardwareSubs attaches the
                                    ' same HardwareLineUiInfo type, so code reading Tag can cast
                                    ' to it whichever method built the subscription.
                                    .Tag = uiInfo
                                End With
                                hcsi.AddLineSubscription(cls)
                            End While
                        End Using
                    End Using

                    ' Added even when the server's query returned no line rows.
                    functionReturnValue.AddConnection(hcsi)
                Next
            End If


        Catch ex As Exception
            ' On an exception, the Connections object is returned with whatever servers were added
            ' before the failure.
            Call ___BRDebug.Append(ex.Message)
        End Try

        Call ___BRDebug.ExitMethod(DebugMode.Normal)
        Return functionReturnValue
    End Function

    'checks to see if Server has subscriptions
    Public Shared Function HardwareServerHasSubscriptions(ByRef connStr As String, ByRef HwServerId As Integer) As Integer
        ' Returns 1 when at least one HardwareSubs row names the server, and 0 when none does. A
        ' failed query also returns 1, so a caller that deletes only on 0 keeps the server when
        ' the check cannot run.
        Call ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim functionReturnValue As Integer

        Try
            Using connDatabase As New SqlConnection(connStr)
                connDatabase.Open()
                Using cmd As New SqlCommand("USE MyriadLogging;SELECT COUNT([ID]) AS HWCOUNT FROM [HardwareSubs] WHERE [ServerID]=" & HwServerId, connDatabase)
                    Using sqlOutput As SqlDataReader = cmd.ExecuteReader
                        ' COUNT always yields exactly one row, so this single Read positions on
                        ' it.
                        sqlOutput.Read()
                        ' The alias is HWCOUNT but the lookup uses hwCount. The reader falls back
                        ' to a case-insensitive name match, so the column still resolves.
                        If Val(sqlOutput("hwCount")) > 0 Then
                            functionReturnValue = 1
                        Else
                            functionReturnValue = 0
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Call ___BRDebug.Append(ex.Message)
            functionReturnValue = 1
        End Try
        Call ___BRDebug.ExitMethod(DebugMode.Normal)
        Return functionReturnValue
    End Function

    'checks if any network events have occurred for the hardware line subscription to see if it should be removed
    Public Shared Function HardwareLineHasEvents(ByRef connStr As String, ByRef logId As Integer, ByRef hardwareLineId As Integer) As Integer
        ' Counts the network events recorded against one HardwareSubs line within a log. The
        ' result is 0 when none were stored and also when the query fails.
        Call ___BRDebug.EnterMethod()
        Dim functionReturnValue As Integer = 0

        Try
            Using connDatabase As New SqlConnection(connStr)
                connDatabase.Open()
                ' The event type is written as its integer value, matching the integer that
                ' InsertHardwareEvents stores. All three values are embedded as numbers.
                Using cmd As New SqlCommand($"USE MyriadLogging;SELECT COUNT([ID]) AS EVENTCOUNT FROM [Events] WHERE [Type]={CInt([Event].EventTypeEnum.Network)} AND [Source]={hardwareLineId} AND [LogId]={logId}",
                                          connDatabase)
                    Using sqlOutput As SqlDataReader = cmd.ExecuteReader
                        If sqlOutput.Read Then
                            ' The alias EVENTCOUNT is found under the name EventCount through the
                            ' reader's case-insensitive fallback.
                            functionReturnValue = Val(sqlOutput("EventCount"))
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Call ___BRDebug.AppendException(___BRDebug.DebugMode, ex)
        End Try

        Call ___BRDebug.ExitMethod()
        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Maps a folder path to the ID of the log whose RootDirectory matches it. Returns -1 when no
    ''' log matches and -2 when the query fails.
    ''' </summary>
    Public Shared Function GetLogIdFromPath(ByRef connStr As String, Path As String) As Integer
        Call ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim functionReturnValue As Integer = -1 'will default to invalid

        'adding slash at end
        If Path.EndsWith(System.IO.Path.DirectorySeparatorChar) = False Then
            ' Path is passed ByVal, so appending the separator only changes this copy. D:\Logs\A
            ' becomes D:\Logs\A\ and can then equal a stored D:\Logs\A\. A stored root that lacks
            ' the trailing separator never matches.
            Path &= System.IO.Path.DirectorySeparatorChar
        End If

        Try
            Using connDatabase As New SqlConnection(connStr)
                connDatabase.Open()
                ' Every Log row is read and compared here rather than in SQL, so the comparison
                ' rule below applies, and the first match wins.
                Using cmd As New SqlCommand("USE MyriadLogging;SELECT [ID],[RootDirectory] FROM [Log]", connDatabase)
                    Using sqlOutput As SqlDataReader = cmd.ExecuteReader
                        While sqlOutput.Read
                            'performing 'Text' comparison
                            If StrComp(DatabaseFn.SafeItem(sqlOutput, "RootDirectory", ""), Path, CompareMethod.Text) = 0 Then
                                functionReturnValue = sqlOutput("id")
                                Exit While
                            End If
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Call ___BRDebug.Append(ex.Message)
            functionReturnValue = -2
        End Try

        Call ___BRDebug.ExitMethod(DebugMode.Normal)
        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Writes one Events row per hardware event in e.Events, all on one connection and without a
    ''' transaction. A failure on one event leaves the earlier rows in place and returns False. True
    ''' means every event was either inserted or skipped.
    ''' </summary>
    Public Shared Function InsertHardwareEvents(ByRef LogId As Integer, ByRef connStr As String,
                                                ByRef e As HardwareServiceCore5.HardwareEventArgs) As Boolean
        Call ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim functionReturnValue As Boolean = False

        Try
            Using connDatabase As New SqlConnection(connStr)
                connDatabase.Open()

                'Going through all the events and inserting
                For Each ev As HardwareServiceCore5.HardwareEvent In e.Events
                    'Put log database Id into this object
                    Dim objDbEvent As New DBEvent With {
                        .Event = ev
                    }
                    ' The lookup uses e.ClientKey as the HardwareServers ID. It is expected to
                    ' fill the event's Server.DatabaseID with the matching HardwareSubs ID and
                    ' LocalLineName with that line's local name; the insert below reads both.
                    GetHardwareServerIDFromEvent(connDatabase, e.ClientKey, objDbEvent)
                    ' The test is on the event's own server reference, not on the lookup result.
                    ' When the lookup finds no line it sets DatabaseID to 0, and the row is still
                    ' written with Source 0.
                    If ev.Server.Reference > 0 Then
                        ' Description is the local line name found by the lookup, and Source is
                        ' the line's [HardwareSubs] ID that the lookup put in DatabaseID (006 and
                        ' HardwareLineHasEvents match Source to it). StartTime and EndTime both take
                        ' the event timestamp, so each network event has zero length.
                        Using db2Query As New SqlCommand("USE MyriadLogging;INSERT INTO [Events] (LogId, Description, Type, SubType, Source, StartTime, EndTime) VALUES (@LogId, " _
                                                         & "@Description, @Type, @SubType, @Source, @StartTime, @EndTime)", connDatabase)
                            With db2Query.Parameters
                                .Add(New SqlClient.SqlParameter("@LogId", LogId))
                                .Add(New SqlClient.SqlParameter("@Description", objDbEvent.LocalLineName))
                                .Add(New SqlClient.SqlParameter("@Type", CInt([Event].EventTypeEnum.Network)))
                                .Add(New SqlClient.SqlParameter("@SubType", CInt([Event].EventSubTypeEnum.None)))
                                .Add(New SqlClient.SqlParameter("@Source", objDbEvent.Event.Server.DatabaseID))
                                .Add(New SqlClient.SqlParameter("@StartTime", objDbEvent.Event.Timestamp))
                                .Add(New SqlClient.SqlParameter("@EndTime", objDbEvent.Event.Timestamp))
                            End With
                            db2Query.ExecuteNonQuery()
                        End Using
                    End If
                Next
            End Using
            ' Reached only after every event was handled; the connection is already closed at this
            ' point.
            functionReturnValue = True
        Catch ex As Exception
            Call ___BRDebug.Append(ex.Message)
            functionReturnValue = False
        End Try
        Call ___BRDebug.ExitMethod(DebugMode.Normal)
        Return functionReturnValue
    End Function

    ''' <summary>
    ''' This method fetches the address of a hardware server from its database ID.
    ''' </summary>
    ''' <param name="connStr">Connection string to be used for queries</param>
    ''' <param name="ServerId">The database ID of the hw server</param>
    Public Shared Function GetHardwareServerAddressFromId(ByRef connStr As String,
                                                         ByRef ServerId As Integer) As String
        ' Returns the Address of the HardwareServers row with this ID. It returns an empty string
        ' when no row exists, when the column is NULL or when the query fails, and both outcomes
        ' are traced.
        Call ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim functionReturnValue As String = ""
        Dim sql As String
        Dim msg As String

        Try

            Using connDatabase As New SqlConnection(connStr)
                connDatabase.Open()
                sql = "USE MyriadLogging;SELECT [Address] FROM [HardwareServers] WHERE [ID] = " & ServerId
                Using dbQuery As New SqlCommand(sql, connDatabase)
                    Using sQLOutput As SqlDataReader = dbQuery.ExecuteReader
                        If sQLOutput.Read Then
                            ' Appending "" turns a NULL address into an empty string rather than
                            ' DBNull.
                            functionReturnValue = sQLOutput("Address") & ""
                        End If
                    End Using
                End Using
            End Using

            msg = "Hardware Server address with ID " & ServerId & " is " & functionReturnValue
            Call ___BRDebug.Append(msg, DebugMode.Normal)

        Catch ex As Exception
            msg = "Error retrieving hardware server Id: " & ex.Message
            Call ___BRDebug.Append(msg, DebugMode.Normal)
        End Try
        Call ___BRDebug.ExitMethod(DebugMode.Normal)

        Return functionReturnValue
    End Function

    ''' <summary>
    ''' This method goes into the hardware subs table and fetches the DB ID (for display purpose.
    ''' </summary>
    ''' <param name="conn">Connection object to be used for queries</param>
    ''' <param name="ServerId">The database ID of the hw server the event was called</param>
    ''' <param name="ev">The hardware event</param>
    ''' <remarks>The actual IDs are "Myriad" layer object referencrs and is different from the Database references</remarks>
    Private Shared Sub GetHardwareServerIDFromEvent(ByRef conn As SqlClient.SqlConnection,
                                                    ByRef ServerId As Integer, ByRef ev As Object)
        ' Resolves a hardware event to its HardwareSubs row. ev is typed Object, so all member
        ' access below is late bound and works only with a value that has Event and LocalLineName
        ' members, as DBEvent does. On no match, DatabaseID is set to 0 and LocalLineName is left
        ' as it was. On an exception, neither is set.
        Call ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim msg As String
        Dim sql As String
        Try
            ' Traced before the query, so the line index in question is visible even when the
            ' lookup fails.
            msg = "ev.DeviceLineIndex is " & ev.Event.DeviceLineIndex
            Call ___BRDebug.Append(msg)

            ' The match is on server ID, remote line index and remote device index only, with no
            ' log filter, and the first returned row is used. The WHERE on HardwareSubs columns
            ' drops the unmatched rows that the RIGHT JOIN would otherwise add.
            sql = "USE MyriadLogging;" &
                  "SELECT [HardwareSubs].ID,[HardwareSubs].[LocalLineName] FROM [HardwareSubs] RIGHT JOIN [HardwareServers]" &
                  " ON [HardwareServers].ID = [HardwareSubs].ServerID WHERE [HardwareServers].[ID] = " & ServerId &
                  " AND [HardwareSubs].[RemoteLineIndex] = " & ev.Event.DeviceLineIndex &
                  " AND [HardwareSubs].[RemoteDeviceIndex] = " & ev.Event.ServiceDeviceIndex

            Using cmd As New SqlClient.SqlCommand(sql, conn)
                Using sqlOutput As SqlDataReader = cmd.ExecuteReader
                    If sqlOutput.Read Then
                        ' Val converts the row ID. This is the value InsertHardwareEvents writes
                        ' to Events.Source.
                        ev.Event.Server.DatabaseID = Val(sqlOutput("ID"))
                        ev.LocalLineName = sqlOutput("LocalLineName") & ""
                    Else
                        ev.Event.Server.DatabaseID = 0
                    End If
                End Using
            End Using

        Catch ex As Exception
            msg = ex.Message
            Call ___BRDebug.Append(msg)
        End Try
        Call ___BRDebug.ExitMethod(DebugMode.Normal)
        Return
    End Sub

    ''' <summary>
    ''' Inserts the notification into the DB
    ''' </summary>
    ''' <param name="connstr">Connection string for DB query</param>
    ''' <param name="Type">The Notification type</param>
    ''' <param name="LogID">Database ID of the log</param>
    ''' <param name="Data">The data associated with the notification</param>
    ''' <returns>True of Insert successful, else False</returns>
    ''' <remarks></remarks>
    Public Shared Function InsertNotification(ByRef connstr As String, Type As NotificationType,
                                              ByRef LogID As Integer, ByRef Data As String) As Boolean
        ' Adds one Notification row holding the numeric type, the log ID, the local time of the
        ' call and the data text. Returns True when the insert ran and False otherwise.
        Call ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim functionReturnValue As Boolean

        Try
            Dim cmd As XElement = <Command>
                              USE MyriadLogging;
                              INSERT INTO [Notification] (Type, LogID, Timestamp, Data) VALUES (@Type,@LogID,@Timestamp,@Data)
                          </Command>
            Using conn As New SqlConnection(connstr)
                conn.Open()
                Using sqlCmd As New SqlCommand(cmd.Value, conn)
                    With sqlCmd.Parameters
                        .Add(New SqlClient.SqlParameter("@Type", CInt(Type)))
                        .Add(New SqlClient.SqlParameter("@LogID", LogID))
                        ' Now is local time, whereas GetLastSegmentEndTimeUTC and
                        ' UpdateDatabaseLastAccessedTime work in UTC.
                        .Add(New SqlClient.SqlParameter("@Timestamp", Now))
                        ' SqlClient does not send a parameter whose Value is Nothing, and the
                        ' command then fails for a missing parameter. Nothing data is therefore
                        ' stored as an empty string.
                        If Data Is Nothing Then
                            .Add(New SqlClient.SqlParameter("@Data", ""))
                        Else
                            .Add(New SqlClient.SqlParameter("@Data", Data))
                        End If
                    End With
                    sqlCmd.ExecuteNonQuery()
                End Using

                functionReturnValue = True
            End Using

        Catch ex As Exception
            Call ___BRDebug.Append(ex.Message)
            functionReturnValue = False
        End Try
        Call ___BRDebug.ExitMethod(DebugMode.Normal)
        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Runs the given SQL text as-is with ExecuteNonQuery and reports only success or failure. The
    ''' text must select its own database if the connection string does not.
    ''' </summary>
    Public Shared Function FireAndForget(ByRef connStr As String, ByRef sql As String) As Boolean
        Call ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim functionReturnValue As Boolean

        Try
            Using connDatabase As New SqlConnection(connStr)
                connDatabase.Open()
                Using dbQuery As New SqlCommand(sql, connDatabase)
                    dbQuery.ExecuteNonQuery()
                End Using
            End Using
            functionReturnValue = True

        Catch ex As Exception
            Call ___BRDebug.Append(ex.Message)
            functionReturnValue = False
        End Try
        Call ___BRDebug.ExitMethod(DebugMode.Normal)
        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Lists the ID and Name of every log not in the Deleted state, ordered by ID. There is no USE,
    ''' so connStr must point at the logging database. A NULL Name becomes an empty string. It is an
    ''' instance method but reads no instance state.
    ''' </summary>
    Public Function GetLogNamesAndIds(ByRef connStr As String) As List(Of Tuple(Of Integer, String))
        Call ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim lstOut As New List(Of Tuple(Of Integer, String))

        Try

            Using connDatabase As New SqlConnection(connStr)
                connDatabase.Open()
                Using dbQuery As New SqlCommand("SELECT [Name],[ID] FROM [Log] WHERE [RequestedState] <> " & LogDatabaseState.Deleted & " ORDER BY [ID]", connDatabase)
                    Using sqlOutput As SqlDataReader = dbQuery.ExecuteReader
                        While sqlOutput.Read
                            ' Val converts the ID; each tuple holds the ID first and the name
                            ' second.
                            lstOut.Add(New Tuple(Of Integer, String)(Val(sqlOutput("id")), sqlOutput("Name") & ""))
                        End While

                    End Using
                End Using
            End Using

        Catch ex As Exception
            Call ___BRDebug.Append(ex.Message)
        End Try

        Call ___BRDebug.ExitMethod(DebugMode.Normal)
        Return lstOut
    End Function

    ''' <summary>
    ''' This method fetches the hardware servers and their info from Radio DB
    ''' </summary>
    ''' <returns></returns>
    Public Function GetHardwareServers() As List(Of HardwareServiceCore5.ServerInfo)
        ' Loads every HardwareServers row, ordered by ID, into ServerInfo objects through the
        ' instance Connection. There is no USE, so that string must name the logging database.
        ' Each server receives the same fixed 12542 as its fourth constructor argument. A failure
        ' returns the servers read so far.
        Call ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim lstServers As New List(Of HardwareServiceCore5.ServerInfo)
        Try
            Using connDatabase As New SqlConnection(Connection)
                connDatabase.Open()
                Using sqlCmd As New SqlCommand("SELECT * FROM [HardwareServers] ORDER BY [ID]", connDatabase)
                    Dim serverId As Integer
                    Dim address As String
                    Dim description As String
                    Using sqlReader As SqlDataReader = sqlCmd.ExecuteReader
                        While sqlReader.Read
                            serverId = Val(sqlReader("ID"))
                            address = sqlReader("Address") & ""
                            description = sqlReader("Description") & ""
                            ' NULL Address and Description values arrive here as empty strings
                            ' because of the appended "".
                            lstServers.Add(New HardwareServiceCore5.ServerInfo(serverId, address, description, 12542))
                        End While
                    End Using
                End Using
            End Using

        Catch ex As Exception
            Call ___BRDebug.Append(ex.Message)
        End Try
        Call ___BRDebug.ExitMethod(DebugMode.Normal)
        Return lstServers
    End Function

    ''' <summary>
    ''' Loads every HardwareSubs row of one log as a flat list. Unlike LoadHardware, each
    ''' subscription gets its own new parent Connection, referenced through
    ''' ModCommon.GetHardwareConnectionReference(logName), with the row's ServerID as ClientKey and
    ''' no Server object. Colour and device name are not filled.
    ''' </summary>
    Public Function GetHardwareSubs(ByRef LogID As Integer,
                                    ByRef logName As String) As List(Of HardwareServiceCore5.ClientLineSubscription)
        Call ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim lstSubs As New List(Of HardwareServiceCore5.ClientLineSubscription)
        Try
            Using connDatabase As New SqlConnection(Connection)
                connDatabase.Open()
                Using sqlCmd As New SqlCommand("USE MyriadLogging;SELECT * FROM [HardwareSubs] WHERE [LogId] = " & LogID, connDatabase)
                    Using sqlOutput As SqlDataReader = sqlCmd.ExecuteReader
                        While sqlOutput.Read()
                            Dim cls As New HardwareServiceCore5.ClientLineSubscription
                            Dim uiInfo As New SQLDatabase.HardwareLineUiInfo
                            ' Follows the same rule as LoadHardware: any nonzero value is enabled,
                            ' and NULL reads as 0.
                            uiInfo.CaptureEnabled = Not (Val(sqlOutput("CaptureEnabled") & "") = 0)
                            uiInfo.DisplayInPlaybackEnabled = Not (Val(sqlOutput("DisplayEnabled") & "") = 0)
                            uiInfo.DisplayIndex = Val(sqlOutput("DisplayIndex") & "")
                            With cls
                                .Reference = Val(sqlOutput("ID"))
                                .DeviceLineIndex = Val(sqlOutput("RemoteLineIndex"))
                                .LocalName = sqlOutput("LocalLineName") & ""
                                .RemoteName = sqlOutput("RemoteLineName") & ""
                                .ServerDeviceIndex = Val(sqlOutput("RemoteDeviceIndex"))
                                ' A separate Connection is made per row, so two subscriptions on
                                ' the same server do not share a Parent object.
                                .Parent = New HardwareServiceCore5.Connection(ModCommon.GetHardwareConnectionReference(logName))
                                With .Parent
                                    ' ClientKey holds the HardwareServers ID, matching what
                                    ' LoadHardware sets.
                                    .ClientKey = sqlOutput("ServerID")
                                    .AutoSubscribeToLines = False
                                End With
                                .Tag = uiInfo
                            End With
                            lstSubs.Add(cls)
                        End While

                    End Using
                End Using
            End Using

        Catch ex As Exception
            Call ___BRDebug.Append(ex.Message)
        End Try
        Call ___BRDebug.ExitMethod(DebugMode.Normal)
        Return lstSubs
    End Function


    ''' <summary>
    ''' This method retrieves the log metadata format from the database
    ''' </summary>
    ''' <param name="connStr">Connections string object for DB queries</param>
    ''' <param name="logId">Database Log Id</param>
    ''' <returns>String containing the Log Metadta format from the DB</returns>
    Public Shared Function GetLogMetadataFormat(ByRef connStr As String, ByRef logId As Integer) As String
        ' Returns the Log row's MetadataFormat. A missing row, a NULL column and a failed query
        ' all give an empty string, which GetFormattedMetadata treats as having no format.
        Call ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim functionReturnValue As String = "" 'default

        Try
            Using connDatabase As New SqlConnection(connStr)
                connDatabase.Open()
                Using sqlCmd As New SqlCommand("USE MyriadLogging;SELECT [MetadataFormat] FROM [Log] WHERE ID=" & logId, connDatabase)
                    Using sqlReader As SqlDataReader = sqlCmd.ExecuteReader
                        If sqlReader.Read() Then
                            functionReturnValue = sqlReader.Item("MetadataFormat") & ""
                        End If
                    End Using
                End Using
            End Using

        Catch ex As Exception
            Call ___BRDebug.Append(ex.Message)
        End Try
        Call ___BRDebug.ExitMethod(DebugMode.Normal)
        Return functionReturnValue
    End Function

    ''' <summary>
    ''' This method returns with a formatted string after replacing matching tokens using a reference string.
    ''' Tokens of the format string that are not found in the reference string are removed.
    ''' The reference metadata string usually is parsed from the stream audio
    ''' </summary>
    ''' <param name="connStr">Connection string object to be used for queries</param>
    ''' <param name="logID">Database Log Id</param>
    ''' <param name="metadata">Reference metadata string</param>
    ''' <param name="bValid">A value showing if the formatted string was correctlt formatted</param>
    ''' <returns>String once the formatting is done</returns>
    Public Shared Function GetFormattedMetadata(ByRef connStr As String, ByRef logID As Integer,
                                                ByRef metadata As String, ByRef bValid As Boolean) As String
        ' Fills the log's MetadataFormat template from a metadata string. metadata holds frames
        ' separated by !::::~::::!, and each frame is token!::~::!value. For each frame, the
        ' <<token>> placeholder is replaced by the trimmed value, ignoring case. Example: the
        ' format <<Artist>> - <<Title>> with frames Artist→Band and Title→" Song " gives "Band -
        ' Song" and sets bValid to True. A placeholder with no frame in metadata is left in the
        ' result unchanged.
        Call ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim functionReturnValue As String

        Dim strTemp As String = GetLogMetadataFormat(connStr, logID)
        ' A blank or missing format returns an empty string with bValid False, without reading
        ' metadata.
        If String.IsNullOrWhiteSpace(strTemp) = True Then
            bValid = False
            'no formatting , just return as is
            Call ___BRDebug.ExitMethod("No metadata format")
            Return ""
        End If

        Try
            'getting all token-value pairs by splitting using the frame separator
            Dim newMeta As String() = Split(metadata, "!::::~::::!")
            Dim bFormatted As Boolean = False
            Dim tempString As String()
            Dim lst As New List(Of String)
            For Each nm As String In newMeta
                'separating token and value
                tempString = Split(nm, "!::~::!")
                ' Only frames with exactly one separator (upper bound 1) take part. A frame with
                ' two or more separators is ignored, and a frame with none is only added to lst.
                If tempString.GetUpperBound(0) = 1 Then
                    'This condition is for tokens with actual values
                    If InStr(strTemp, "<<" & tempString(0) & ">>", CompareMethod.Text) > 0 Then
                        ' Replace ignores case here, so <<artist>> in the template is filled by a
                        ' frame whose token is Artist. The value is trimmed, so " Song " inserts
                        ' "Song".
                        strTemp = Replace(strTemp, "<<" & tempString(0).Trim & ">>", tempString(1).Trim, Compare:=CompareMethod.Text)
                        bFormatted = True
                    Else
                        'Removing token from formatted string since no reference found to replace token
                        strTemp = Replace(strTemp, "<<" & tempString(0).Trim & ">>", "", Compare:=CompareMethod.Text)
                        ' Both branches set bFormatted, so any well-formed frame counts as
                        ' formatting even when its token is absent from the template. When the
                        ' token has no surrounding spaces, the removal in this branch changes
                        ' nothing.
                        bFormatted = True
                    End If
                    lst.Add(tempString(0))
                ElseIf tempString.GetUpperBound(0) = 0 Then
                    'Tokens with no value - appending to the list for use later if no match is made with 'match to reference' tokens
                    lst.Add(tempString(0))
                End If
            Next

            'bValid is TRUE if any match is found, else, return false, formatted string could be null or empty
            bValid = bFormatted AndAlso Not String.IsNullOrWhiteSpace(strTemp)
            functionReturnValue = strTemp
        Catch ex As Exception
            Call ___BRDebug.Append(ex.Message)

            ' On an exception, the result is empty and bValid keeps the value the caller passed
            ' in, because it is assigned only after the loop.
            functionReturnValue = ""
        End Try
        Call ___BRDebug.ExitMethod(DebugMode.Normal)
        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Update when a new segment is logged
    ''' </summary>
    ''' <param name="stream"></param>
    ''' <param name="segmentPath">Path + File Name</param>
    ''' <param name="previewFilePath">Path + Preview Filename</param>
    ''' <param name="dtStart">Start time</param>
    ''' <param name="dtEnd">End time</param>
    Public Shared Sub InsertNewSegment(ByRef connStr As String,
                                       stream As Stream,
                                       ByVal segmentPath As String,
                                       ByVal previewFilePath As String,
                                       ByRef dtStart As Date,
                                       ByRef dtEnd As Date)
        ' Records a new Segment row for stream.ID, with both file paths made relative to
        ' stream.RootDirectory by ModCommon.RelativePathFromSegmentPath. Unlike most methods here,
        ' failures are rethrown to the caller, while the trace exit is still written in the
        ' Finally block.
        Call ___BRDebug.EnterMethod(DebugMode.Normal)
        Try
            Dim newSegmentFilePath As String = ModCommon.RelativePathFromSegmentPath(stream.RootDirectory, segmentPath)
            Dim newSegmentPreviewFilePath As String = ModCommon.RelativePathFromSegmentPath(stream.RootDirectory, previewFilePath)

            Using connDatabase As New SqlConnection(connStr)
                connDatabase.Open()
                Dim cmd As XElement = <Command>
                                       USE MyriadLogging;
                                       INSERT INTO [Segment] (LogID, Filename, PreviewFilename, StartTime, EndTime, Standardised, Archived) VALUES (@LogID, @Filename, @PreviewFilename, @StartTime, @EndTime, @Standardised, @Archived)
                                   </Command>

                Using dbQuery As New SqlCommand(cmd.Value, connDatabase)
                    With dbQuery.Parameters
                        ' stream.ID is the log ID stored in Segment.LogID, the column that every
                        ' segment query in this class filters on.
                        .Add(New SqlClient.SqlParameter("@LogID", stream.ID))
                        .Add(New SqlClient.SqlParameter("@Filename", newSegmentFilePath))
                        .Add(New SqlClient.SqlParameter("@PreviewFilename", newSegmentPreviewFilePath))

                        'use a string in front of the database, to ensure that the value in the database matches the value in the filename. This removes
                        'casting errors when there is no 7 digit milliseconds in the filename.

                        .Add(New SqlClient.SqlParameter("@StartTime", dtStart.ToString("yyyy-MM-dd HH:mmm:sss.fffffff")))
                        .Add(New SqlClient.SqlParameter("@EndTime", dtEnd.ToString("yyyy-MM-dd HH:mmm:sss.fffffff")))

                        .Add(New SqlClient.SqlParameter("@Standardised", 0))
                        ' New segments start as neither standardised nor archived; these are the
                        ' two columns ML5_New_Segment_Index includes.
                        .Add(New SqlClient.SqlParameter("@Archived", 0))
                    End With

                    Call DatabaseFn.ExecuteNonQueryRetry(dbQuery, 10, 200)
                End Using
            End Using

        Catch ex As Exception
            Throw
        Finally
            Call ___BRDebug.ExitMethod(DebugMode.Normal)
        End Try

    End Sub


    ''' <summary>
    ''' This method checks if the log name is already used to avoid duplicate log names
    ''' </summary>
    ''' <param name="connStr">Connecrction string object to be used for DB queries</param>
    ''' <param name="logName">Log name to be checked</param>
    ''' <returns>True or False</returns>
    Public Shared Function LogNameExists(ByRef connStr As String, ByRef logName As String) As Boolean
        ' Tells whether any Log row already has exactly this Name. There is no USE, and a failed
        ' query reports False, the same answer as for an unused name.
        Call ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim functionReturnValue As Boolean
        Try
            Using connDatabase As New SqlConnection(connStr)
                connDatabase.Open()
                Using cmd As New SqlClient.SqlCommand("SELECT COUNT([id]) FROM [Log] WHERE [Name]=@Name", connDatabase)
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@Name", logName))
                    ' COUNT converts to Boolean: 0 gives False, and any positive count, such as 2
                    ' for duplicate names, gives True.
                    functionReturnValue = Convert.ToBoolean(cmd.ExecuteScalar())
                End Using
            End Using
        Catch ex As Exception
            Call ___BRDebug.Append(ex.Message)
            functionReturnValue = False
        End Try
        Call ___BRDebug.ExitMethod(DebugMode.Normal)
        Return functionReturnValue
    End Function

    '/////////////////////////////////////////////////////////////////////////////////////////////////////
    'Shared Methods - When direct access to database is needed
    '/////////////////////////////////////////////////////////////////////////////////////////////////////
    ''' <summary>
    ''' Use this Shared method to test database connection
    ''' </summary>
    ''' <param name="connStr">Connection String</param>
    ''' <param name="errorOut">Error returned</param>
    ''' <returns>True if connection successful, else - False</returns>
    Public Shared Function TestDatabaseConnection(ByRef connStr As String, ByRef errorOut As String) As Boolean
        ' Checks the database in two steps: DatabaseExists through a temporary instance, then a
        ' read of DescriptionV5. Returns True only when a version row exists. errorOut is empty
        ' whenever the database exists, even if no row was found. Because DatabaseExists swallows
        ' its own exceptions, an unreachable server is reported as "The database was not found."
        Call ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim functionReturnValue As Boolean = False
        Dim objDb As New SQLDatabase(connStr)
        Try
            'Database exists - return true
            If objDb.DatabaseExists Then
                Using connDatabase As New SqlConnection(connStr)
                    connDatabase.Open()
                    Using cmd As New SqlClient.SqlCommand("USE MyriadLogging;SELECT [Version] FROM [DescriptionV5]", connDatabase)
                        Using sqlOutput As SqlClient.SqlDataReader = cmd.ExecuteReader
                            ' Read returns True only when DescriptionV5 holds at least one row.
                            functionReturnValue = sqlOutput.Read
                        End Using
                    End Using
                End Using
                errorOut = ""
            Else
                errorOut = "The database was not found."
            End If

        Catch ex As Exception
            Call ___BRDebug.Append(ex.Message)
            errorOut = ex.Message
            functionReturnValue = False
        End Try
        Call ___BRDebug.ExitMethod(DebugMode.Normal)
        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Use this Shared method to run a scalar query(which will have no output)
    ''' </summary>
    ''' <param name="connStr">Connection String</param>
    ''' <param name="sql">SQL Command to be run</param>
    ''' <returns>True if successful, else - False</returns>
    Public Shared Function RunScalarQuery(ByRef connStr As String, ByRef sql As String) As Boolean
        ' Runs sql with ExecuteNonQuery and discards any result rows. It behaves like
        ' FireAndForget: True on success, False after tracing an exception.
        Call ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim functionReturnValue As Boolean
        Try
            Using connDatabase As New SqlConnection(connStr)
                connDatabase.Open()
                Using cmd As New SqlClient.SqlCommand(sql, connDatabase)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
            functionReturnValue = True
        Catch ex As Exception
            Call ___BRDebug.Append(ex.Message)
            functionReturnValue = False
        End Try
        Call ___BRDebug.ExitMethod(DebugMode.Normal)
        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Use this Shared method to run a scalar command (which will have no output)
    ''' </summary>
    ''' <param name="connStr">Connection String</param>
    ''' <param name="cmd"></param>
    ''' <returns>True if successful, else - False</returns>
    Public Shared Function RunScalarCommand(ByRef connStr As String, ByRef cmd As SqlClient.SqlCommand) As Boolean
        ' Runs a command built by the caller on a new connection. The command's Connection is
        ' overwritten and the Using disposes the command, so callers must not reuse it afterwards.
        ' A Nothing command returns False at once.
        Call ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim functionReturnValue As Boolean
        If cmd Is Nothing Then Return False
        Try
            Using connDatabase As New SqlConnection(connStr)
                connDatabase.Open()
                Using cmd
                    cmd.Connection = connDatabase
                    cmd.ExecuteNonQuery()
                End Using
            End Using
            functionReturnValue = True
        Catch ex As Exception
            Call ___BRDebug.Append(ex.Message)
            functionReturnValue = False
        End Try
        Call ___BRDebug.ExitMethod(DebugMode.Normal)
        Return functionReturnValue
    End Function

#End Region

#Region "Public Methods"

#Region "Database initialization functions"

    ''' <summary>
    ''' Checks whether the database exists
    ''' </summary>
    ''' <returns>True if the database exists, else False</returns>
    Public Function DatabaseExists() As Boolean
        ' Asks sys.databases for the logging database by name. That catalog view is server-wide,
        ' so no USE is needed. Returns True only when the count is exactly 1. Errors give False
        ' and set LastError, so a False result with an empty LastError means the server answered
        ' and the database is absent.
        Call ___BRDebug.EnterMethod(DebugMode.Normal)
        mstrLastError = ""
        Dim functionReturnValue As Boolean = False
        Dim strTemp As String
        Dim msg As String
        Try

            strTemp = "SELECT COUNT(database_id) FROM sys.databases WHERE name = 'MyriadLogging'"
            Using connDatabase As New SqlConnection(Connection)
                connDatabase.Open()
                Using cmd As New SqlClient.SqlCommand(strTemp, connDatabase)
                    Using sqlOutput As SqlClient.SqlDataReader = cmd.ExecuteReader
                        If sqlOutput.Read Then
                            functionReturnValue = Val(sqlOutput(0).ToString) = 1
                        Else
                            functionReturnValue = False
                        End If
                    End Using
                End Using
            End Using

            msg = "Database Exists? " & functionReturnValue
            Call ___BRDebug.Append(msg)

        Catch ex As Exception
            msg = ex.Message
            Call ___BRDebug.Append(msg)
            mstrLastError = ex.Message
        End Try

        Call ___BRDebug.ExitMethod(DebugMode.Normal)
        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Makes sure the local system account has a Windows login and adds it to the sysadmin server
    ''' role. The login is created only if it is missing, but the role call runs every time. The
    ''' connection string must carry rights to create logins and change server roles.
    ''' </summary>
    Public Function GrantLocalSystemSysAdmin(ByRef connStr As String) As Boolean
        Call ___BRDebug.EnterMethod()
        Dim ret As Boolean
        Dim sql As String = "
IF NOT EXISTS(SELECT name FROM master.sys.server_principals WHERE NAME = 'NT AUTHORITY\SYSTEM')
BEGIN
CREATE LOGIN [NT AUTHORITY\SYSTEM] FROM WINDOWS WITH DEFAULT_DATABASE = [master], DEFAULT_LANGUAGE=[us_english]
END
EXEC sp_addsrvrolemember 'NT AUTHORITY\SYSTEM', 'sysadmin';
"

        Try
            Using conn As New SqlConnection(connStr)
                conn.Open()
                Using cmd As New SqlCommand(sql, conn)
                    cmd.ExecuteNonQuery()
                End Using
            End Using

            ret = True

        Catch ex As Exception
            ret = False
            Call ___BRDebug.AppendException(DebugMode.Normal, ex)
        End Try

        Call ___BRDebug.ExitMethod()
        Return ret
    End Function


    ''' <summary>
    ''' Creates the database if it doesn't exist
    ''' </summary>
    ''' <returns>True is database exists or was successfully created, else False</returns>
    Public Function Create(Optional ByRef Silent As Boolean = False) As Boolean

        ' Creates the empty logging database when DatabaseExists reports it missing. Tables are
        ' not created here but by Validate, so the two must be called in that order. Returns True
        ' when the database already exists or was created.
        Call ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim functionReturnValue As Boolean

        mstrLastError = ""

        ' If DatabaseExists itself fails, it returns False. CREATE DATABASE then runs anyway and
        ' reports its own error through LastError.
        If Not DatabaseExists() Then
            Dim strTemp As String
            Dim msg As String
            Try

                Using conn As New SqlConnection(Connection)
                    conn.Open()
                    strTemp = "CREATE DATABASE MyriadLogging"
                    Using cmd As New SqlCommand(strTemp, conn)
                        cmd.ExecuteNonQuery()
                    End Using
                End Using
                functionReturnValue = True

            Catch ex As Exception
                mstrLastError = ex.Message
                msg = ex.Message
                Call ___BRDebug.Append(msg)
                functionReturnValue = False
            End Try

        Else
            functionReturnValue = True

        End If

        Call ___BRDebug.ExitMethod(DebugMode.Normal)
        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Return true if valid
    ''' </summary>
    ''' <returns>True if database is validated successfully, else False</returns>
    Public Function Validate() As Boolean

        ' Brings the schema up to the 5.63 layout. If DescriptionV5 already holds a version of at
        ' least 5.63, it returns True at once. Otherwise it runs the table validators in a fixed
        ' order on one connection, stopping at the first failure. It then creates the read-only
        ' user, runs DatabaseFn.ValidateDatabase with the catalog forced to the logging database,
        ' writes version 5.63 and seeds the network path setting.
        Call ___BRDebug.EnterMethod(DebugMode.Normal)

        Dim functionReturnValue As Boolean = False

        Try

            Using conn As New SqlConnection(Connection)
                conn.Open()

                ' Set when the stored version is missing, older or unreadable; only a value of
                ' False lets the method return early.
                Dim createDb As Boolean = False

                Try

                    'Check to see if the database is up to date
                    Using cmd As New SqlClient.SqlCommand("USE MyriadLogging;SELECT [Version] FROM [DescriptionV5]", conn)
                        Using sqlOutput As SqlClient.SqlDataReader = cmd.ExecuteReader()
                            ' An empty DescriptionV5 means the schema was never stamped, so full
                            ' validation runs.
                            If Not sqlOutput.HasRows Then
                                'probably a new database
                                createDb = True
                            Else
                                sqlOutput.Read()
                                'Database version lower than the current handled version
                                'This is not enough information ideally since the database could have errors that is not tested for.
                                'still keeping it in order to quickly return if database is fine
                                If CSng(sqlOutput("Version")) < 5.63F Then
                                    ' Example: a stored 5.6 is below 5.63 and triggers full
                                    ' validation. 5.63, the value stamped at the end of this
                                    ' method, skips it on later calls.
                                    createDb = True
                                End If
                            End If
                        End Using
                    End Using

                Catch ex As Exception
                    Call ___BRDebug.Append("Failed to get database version: " & ex.Message)
                    ' A failure here, such as a missing DescriptionV5 table on a new database, is
                    ' treated as an outdated schema rather than as an error.
                    createDb = True
                End Try

                If Not createDb Then
                    Call ___BRDebug.ExitMethod(DebugMode.Detailed, "Database is up to date.")
                    ' Returns from inside the Using, which still closes the connection; LastError
                    ' is left as it was.
                    Return True
                End If

                Call ___BRDebug.Append("Validating Log table")
                ' Each Exit Try leaves functionReturnValue False and skips the remaining tables,
                ' the user, the shared validation and the version stamp. A partly migrated
                ' database therefore keeps its old version and is validated again next time.
                If Not ValidateLogTable(conn) Then
                    Exit Try
                End If

                If Not ValidateLogSettingsTable(conn) Then
                    Exit Try
                End If

                If Not ValidateLogInfoTable(conn) Then
                    Exit Try
                End If

                If Not ValidateSegmentTable(conn) Then
                    Exit Try
                End If

                If Not ValidateEventsTable(conn) Then
                    Exit Try
                End If

                If Not ValidateEventTypesTable(conn) Then
                    Exit Try
                End If

                If Not ValidateEventSubTypesTable(conn) Then
                    Exit Try
                End If

                If Not ValidateHardwareServersTable(conn) Then
                    Exit Try
                End If

                If Not ValidateHardwareSubsTable(conn) Then
                    Exit Try
                End If

                If Not ValidateEPGTable(conn) Then
                    Exit Try
                End If

                If Not ValidateNotificationTable(conn) Then
                    Exit Try
                End If

                'It is important to create user after the database is created.
                CreateDatabaseUser(conn, "MyriadLoggingUser")

                'Checking if connection string has InitialCatalog
                Call ___BRDebug.Append("Checking connection has InitialCatalog for Common 5 validation")
                ' The shared validation opens its own connection. Without an Initial Catalog, that
                ' connection would start in the login's default database, so the catalog is set to
                ' the logging database.
                Dim connStringBuilder As New SqlConnectionStringBuilder(conn.ConnectionString)
                If String.IsNullOrEmpty(connStringBuilder.InitialCatalog) Then
                    Call ___BRDebug.Append(String.Format("No InitialCatalog, adding {0}", "MyriadLogging"))
                    connStringBuilder.InitialCatalog = "MyriadLogging"
                End If

                Call ___BRDebug.Append(String.Format("Connection is {0}", connStringBuilder.ToString()))

                Using connV5 As New SqlConnection(connStringBuilder.ToString())

                    connV5.Open()

                    ' On failure this returns False before the version is stamped, so the next
                    ' Validate call repeats the whole pass.
                    If DatabaseFn.ValidateDatabase(connV5, DatabaseDescription.DatabaseTypeEnum.MyriadLogging, True) = False Then
                        Call ___BRDebug.ExitMethod(DebugMode.Detailed, "Failed to validate database.")
                        Return False
                    End If

                End Using

                Dim sql As String

                ' Upserts the single DescriptionV5 row with the type, description, version 5.63,
                ' current UTC time and the executing assembly's name. InvariantCulture makes 5.63F
                ' format as 5.63 even where the current culture writes 5,63, which would otherwise
                ' add an extra value to the VALUES list. Writing 5.63 here is what lets the
                ' version check above return early next time.
                sql = String.Format(Globalization.CultureInfo.InvariantCulture, "USE {0};
                                  IF NOT EXISTS(SELECT TOP 1 * FROM [DescriptionV5])
                                   INSERT INTO [DescriptionV5] ([Type],[SubType],[Description],[Version],[LastAccessedDateUtc],[LastAccessedSoftware]) VALUES ({1},0,'{2} {3}',{4}, SYSUTCDATETIME(),'{5}')
                                  ELSE
                                    UPDATE [DescriptionV5] Set [Type]={6}, [SubType]=0,[Description]='{7} {8}',[Version]={9},[LastAccessedDateUtc]=SYSUTCDATETIME(), [LastAccessedSoftware]='{10}'",
                                   "MyriadLogging", CInt(DatabaseDescription.DatabaseTypeEnum.MyriadLogging), "Myriad Logging", "v5", 5.63F, Assembly.GetExecutingAssembly.GetName.Name,
                                   CInt(DatabaseDescription.DatabaseTypeEnum.MyriadLogging), "Myriad Logging", "v5", 5.63F, Assembly.GetExecutingAssembly.GetName.Name
                                    )

                ' Runs on conn. The USE in this batch leaves the session in the logging database,
                ' and the next batch relies on that because it has no USE of its own.
                Using cmd As New SqlClient.SqlCommand(sql, conn)
                    cmd.ExecuteNonQuery()
                End Using

                'initializing Network path root
                Dim networkRootCommand As XElement = <Command>
                              IF NOT EXISTS (SELECT * FROM [SettingsV5] WHERE Item = 'Playback.NetworkPathRoot')
                                INSERT INTO [SettingsV5] (Item, Value) VALUES ('Playback.NetworkPathRoot', '<%= My.Computer.Name.ToUpper & System.IO.Path.DirectorySeparatorChar %>')
                          </Command>
                ' CStr of the XElement yields its text content. The row is inserted only when
                ' Playback.NetworkPathRoot is absent, using the machine name in upper case plus a
                ' separator, so an existing value is never overwritten.
                sql = CStr(networkRootCommand)
                Using cmd As New SqlClient.SqlCommand(sql, conn)
                    cmd.ExecuteNonQuery()
                End Using

            End Using

            ' Reached only when every table, the shared validation and both writes succeeded.
            functionReturnValue = True

        Catch ex As Exception
            mstrLastError = ex.Message
            Call ___BRDebug.Append(ex.Message)
            functionReturnValue = False

        End Try

        Call ___BRDebug.ExitMethod(DebugMode.Normal)
        Return functionReturnValue

    End Function

    ''' <summary>
    ''' This method creates an index for the table being updated
    ''' </summary>
    ''' <param name="IndexName">Index name</param>
    ''' <param name="TableName">Table Name on which the Index is built</param>
    ''' <param name="KeyColumns">Key columns for the index - one or more</param>
    ''' <param name="NonKeyColumns">Index 'Include' columns - optional, can be null</param>
    ''' <param name="Unique">Whether to make the index Unique</param>
    ''' <param name="Clustered">Whether to make the index clustered</param>
    ''' <returns>True if successful, else False</returns>
    Public Function CreateTableIndex(ByRef IndexName As String, ByRef TableName As String,
                                     ByRef KeyColumns As List(Of String),
                                     NonKeyColumns As List(Of String),
                                     Unique As Boolean, Clustered As Boolean) As Boolean

        ' Drops any index of this name and creates it again on TableName. Callers pass the table
        ' schema-qualified, as in dbo.Log, so it becomes a three-part name after the logging
        ' database. Runs on its own connection from the Connection property, not on the caller's.
        ' The table validators ignore the result, so a failed index never fails validation.
        Call ___BRDebug.EnterMethod(DebugMode.Detailed, $"{TableName}.{IndexName}")

        ' Guards against an empty column list or blank names; nothing is sent to the server in
        ' those cases, and False is returned.
        If KeyColumns.Count = 0 Then
            Call ___BRDebug.ExitMethod(DebugMode.Detailed, "No columns specified")
            Return False

        ElseIf String.IsNullOrWhiteSpace(IndexName) Then
            Call ___BRDebug.ExitMethod(DebugMode.Detailed, "No IndexName")
            Return False

        ElseIf String.IsNullOrWhiteSpace(TableName) Then
            Call ___BRDebug.ExitMethod(DebugMode.Detailed, "No TableName")
            Return False

        End If

        Dim functionReturnValue As Boolean

        ' The existence test looks the name up across all of sys.indexes, with no table filter.
        ' For ML5_Events on dbo.Events, the batch reads DROP INDEX dbo.Events.ML5_Events, then
        ' CREATE NONCLUSTERED INDEX ML5_Events on the logging database's dbo.Events, and each key
        ' column is emitted as [name] followed by a comma.
        Dim cmd As XElement = <Command>
                          USE MyriadLogging;
                          IF EXISTS(SELECT name FROM sys.indexes WHERE name = '<%= IndexName %>')
                                DROP INDEX <%= TableName & "." & IndexName %>
                          
                            CREATE <%= If(Unique, "UNIQUE ", "") %><%= If(Clustered, "CLUSTERED", "NONCLUSTERED") %> 
                            INDEX <%= IndexName %> 
                            ON MyriadLogging.<%= TableName %>
                            (<%= KeyColumns.Select(Function(s) "[" & s & "],") %></Command>

        Dim sql As String = cmd.Value
        ' Every key column is followed by a comma, and the element ends right after the last one,
        ' so the final character is that comma. Removing it and appending ")" turns
        ' ([LogId],[ServerId], into ([LogId],[ServerId]). Any whitespace before </Command> would
        ' break this trim.
        sql = Left(sql, sql.Length - 1)
        sql &= ")"

        ' INCLUDE and the WITH option list are appended only when non-key columns are given; for
        ' the Segment index this adds INCLUDE ([Standardised],[Archived]). Without them, the index
        ' is created with the server's default options.
        If NonKeyColumns IsNot Nothing AndAlso NonKeyColumns.Any Then
            sql &= " INCLUDE ([" & Join(NonKeyColumns.ToArray, "],[") & "])"
            sql &= " WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, SORT_IN_TEMPDB = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]"
        End If

        Try

            Using connDatabase As New SqlConnection(Connection)
                connDatabase.Open()
                Using cmdQuery As New SqlClient.SqlCommand(sql, connDatabase)
                    cmdQuery.ExecuteNonQuery()
                End Using
            End Using

            functionReturnValue = True

        Catch ex As SqlException When ex.Number = 3701

            ' An SqlException numbered 3701 is reported as success rather than as a failure.
            functionReturnValue = True

        Catch ex As Exception
            functionReturnValue = False
            Call ___BRDebug.Append($"Error creating Index {IndexName} on table {TableName} : {ex.Message}")

        End Try

        Call ___BRDebug.ExitMethod(DebugMode.Normal)
        Return functionReturnValue

    End Function

    ''' <summary>
    ''' Creates the Log table when it is missing. Otherwise, column by column, it alters existing
    ''' columns to the listed type and nullability or adds missing ones, all in one batch. It then
    ''' adds a nonclustered index on RequestedState, the column GetLogsIdsWithState filters on. The
    ''' other table validators below follow this same pattern with their own columns and indexes.
    ''' </summary>
    Private Function ValidateLogTable(ByRef conn As SqlClient.SqlConnection) As Boolean
        Call ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim functionReturnValue As Boolean

        Dim bOk As Boolean = False
        Dim cmd As XElement = <Command>
            USE MyriadLogging;
            IF NOT EXISTS(SELECT t.name FROM sys.tables t WHERE t.name = 'Log')
                CREATE TABLE [Log] (ID INT IDENTITY(1,1) PRIMARY KEY NOT NULL,Name NVARCHAR(50) NULL,[GUID] NVARCHAR(50) NOT NULL,StreamType INT NOT NULL,DeviceIDOrURL NVARCHAR(300) NULL,Channels INT NULL,StandardiseAfterHours INT NULL,ArchiveAfterHours INT NULL,DeleteAfterHours INT NULL,RootDirectory NVARCHAR(260) NULL,RequestedState INT,MetadataFormat NVARCHAR(255) NULL, AudioFrequency INT NULL)
            ELSE
                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'Log' and c.name = 'ID')
                    ALTER TABLE Log
                    ALTER COLUMN [ID] INT NOT NULL
                ELSE
                    ALTER TABLE Log
                    ADD [ID] INT IDENTITY(1,1) PRIMARY KEY NOT NULL

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'Log' and c.name = 'Name')
                    ALTER TABLE Log
                    ALTER COLUMN [Name] NVARCHAR(50) NULL
                ELSE
                    ALTER TABLE Log
                    ADD [Name] NVARCHAR(50) NULL

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'Log' and c.name = 'GUID')
                    ALTER TABLE Log
                    ALTER COLUMN [GUID] NVARCHAR(50) NULL
                ELSE
                    ALTER TABLE Log
                    ADD [GUID] NVARCHAR(50) NULL

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'Log' and c.name = 'StreamType')
                    ALTER TABLE Log
                    ALTER COLUMN [StreamType] INT NULL
                ELSE
                    ALTER TABLE Log
                    ADD [StreamType] INT NULL

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'Log' and c.name = 'DeviceIDOrURL')
                    ALTER TABLE Log
                    ALTER COLUMN [DeviceIDOrURL] NVARCHAR(300) NULL
                ELSE
                    ALTER TABLE Log
                    ADD [DeviceIDOrURL] NVARCHAR(300) NULL

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'Log' and c.name = 'Channels')
                    ALTER TABLE Log
                    ALTER COLUMN [Channels] INT NULL
                ELSE
                    ALTER TABLE Log
                    ADD [Channels] INT NULL

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'Log' and c.name = 'StandardiseAfterHours')
                    ALTER TABLE Log
                    ALTER COLUMN [StandardiseAfterHours] INT NULL
                ELSE
                    ALTER TABLE Log
                    ADD [StandardiseAfterHours] INT NULL

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'Log' and c.name = 'ArchiveAfterHours')
                    ALTER TABLE Log
                    ALTER COLUMN [ArchiveAfterHours] INT NULL
                ELSE
                    ALTER TABLE Log
                    ADD [ArchiveAfterHours] INT NULL

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'Log' and c.name = 'DeleteAfterHours')
                    ALTER TABLE Log
                    ALTER COLUMN [DeleteAfterHours] INT NULL
                ELSE
                    ALTER TABLE Log
                    ADD [DeleteAfterHours] INT NULL

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'Log' and c.name = 'RootDirectory')
                    ALTER TABLE Log
                    ALTER COLUMN [RootDirectory] NVARCHAR(260) NULL
                ELSE
                    ALTER TABLE Log
                    ADD [RootDirectory] NVARCHAR(260) NULL

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'Log' and c.name = 'RequestedState')
                    ALTER TABLE Log
                    ALTER COLUMN [RequestedState] INT
                ELSE
                    ALTER TABLE Log
                    ADD [RequestedState] INT

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'Log' and c.name = 'MetadataFormat')
                    ALTER TABLE Log
                    ALTER COLUMN [MetadataFormat] NVARCHAR(255) NULL
                ELSE
                    ALTER TABLE Log
                    ADD [MetadataFormat] NVARCHAR(255) NULL

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'Log' and c.name = 'AudioFrequency')
                    ALTER TABLE Log
                    ALTER COLUMN [AudioFrequency] INT NULL
                ELSE
                    ALTER TABLE Log
                    ADD [AudioFrequency] INT NULL

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'Log' and c.name = 'SharePath')
                    ALTER TABLE Log
                    ALTER COLUMN [SharePath] NVARCHAR(2000) NULL
                ELSE
                    ALTER TABLE Log
                    ADD [SharePath] NVARCHAR(2000) NULL
                           </Command>

        ' Value drops the element tags and keeps only the T-SQL text.
        Dim sql As String = cmd.Value

        ' Cleared first so that LastError reflects only this validation.
        mstrLastError = ""

        Try

            Using cmdQuery As New SqlClient.SqlCommand(sql, conn)
                cmdQuery.ExecuteNonQuery()
            End Using

            ' Set before the index is built, so an index failure does not change the result.
            bOk = True

            'Creating Index
            CreateTableIndex("ML5_Log_ID", "dbo.Log", {"RequestedState"}.ToList, Nothing, Unique:=False, Clustered:=False)

        Catch ex As Exception
            mstrLastError = ex.Message
            Call ___BRDebug.Append(ex.Message)
            bOk = False
        End Try

        functionReturnValue = bOk

        Call ___BRDebug.ExitMethod(DebugMode.Normal)
        Return functionReturnValue

    End Function

    ''' <summary>
    ''' Applies the same create-or-alter pattern to HardwareServers (ID, Address, Description). No
    ''' extra index is built; LoadHardware and GetHardwareServerAddressFromId look rows up by the
    ''' primary key ID.
    ''' </summary>
    Private Function ValidateHardwareServersTable(ByRef conn As SqlClient.SqlConnection) As Boolean
        Call ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim functionReturnValue As Boolean

        Dim bOk As Boolean = False
        Dim cmd As XElement = <Command>
            USE MyriadLogging;
            IF NOT EXISTS(SELECT t.name FROM sys.tables t WHERE t.name = 'HardwareServers')
                CREATE TABLE [HardwareServers] (ID INT IDENTITY(1,1) PRIMARY KEY NOT NULL, Address NVARCHAR(50) NULL, Description NVARCHAR(50) NULL)
            ELSE

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'HardwareServers' and c.name = 'ID')
                    ALTER TABLE HardwareServers
                    ALTER COLUMN [ID] INT NOT NULL
                ELSE
                    ALTER TABLE HardwareServers
                    ADD [ID] INT IDENTITY(1,1) PRIMARY KEY NOT NULL

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'HardwareServers' and c.name = 'Address')
                    ALTER TABLE HardwareServers
                    ALTER COLUMN [Address] NVARCHAR(50) NULL
                ELSE
                    ALTER TABLE HardwareServers
                    ADD [Address] NVARCHAR(50) NULL

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'HardwareServers' and c.name = 'Description')
                    ALTER TABLE HardwareServers
                    ALTER COLUMN [Description] NVARCHAR(50) NULL
                ELSE
                    ALTER TABLE HardwareServers
                    ADD [Description] NVARCHAR(50) NULL

                           </Command>

        Dim sql As String = cmd.Value

        mstrLastError = ""

        Try

            Using cmdQuery As New SqlClient.SqlCommand(sql, conn)
                cmdQuery.ExecuteNonQuery()
            End Using

            bOk = True

        Catch ex As Exception
            mstrLastError = ex.Message
            Call ___BRDebug.Append(ex.Message)
            bOk = False
        End Try

        functionReturnValue = bOk

        Call ___BRDebug.ExitMethod(DebugMode.Normal)
        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Applies the same pattern to HardwareSubs. New tables declare CaptureEnabled, DisplayEnabled
    ''' and DisplayIndex NOT NULL with DEFAULT (1), and added columns get the same default. Rows
    ''' that never set these columns therefore load as enabled with display index 1 in LoadHardware
    ''' and GetHardwareSubs.
    ''' </summary>
    Private Function ValidateHardwareSubsTable(ByRef conn As SqlClient.SqlConnection) As Boolean
        Call ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim functionReturnValue As Boolean
        Dim bOk As Boolean = False
        Dim cmd As XElement = <Command>
            USE MyriadLogging;
            IF NOT EXISTS(SELECT t.name FROM sys.tables t WHERE t.name = 'HardwareSubs')
                CREATE TABLE [HardwareSubs] (ID INT IDENTITY(1,1) PRIMARY KEY NOT NULL,LogID INT NOT NULL, RemoteDeviceName NVARCHAR(50) NULL, RemoteDeviceIndex INT NULL, RemoteLineName NVARCHAR(50) NULL, RemoteLineIndex INT NULL, ServerID INT NULL, LocalLineName NVARCHAR(50) NULL, LocalColour INT NULL, CaptureEnabled INT NOT NULL DEFAULT (1), DisplayEnabled INT NOT NULL DEFAULT (1), DisplayIndex INT NOT NULL DEFAULT (1))
            ELSE

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'HardwareSubs' and c.name = 'ID')
                    ALTER TABLE HardwareSubs
                    ALTER COLUMN [ID] INT NOT NULL
                ELSE
                    ALTER TABLE HardwareSubs
                    ADD [ID] INT IDENTITY(1,1) PRIMARY KEY NOT NULL

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'HardwareSubs' and c.name = 'LogID')
                    ALTER TABLE HardwareSubs
                    ALTER COLUMN [LogID] INT NOT NULL
                ELSE
                    ALTER TABLE HardwareSubs
                    ADD [LogID] INT NOT NULL

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'HardwareSubs' and c.name = 'RemoteDeviceName')
                    ALTER TABLE HardwareSubs
                    ALTER COLUMN [RemoteDeviceName] NVARCHAR(50) NULL
                ELSE
                    ALTER TABLE HardwareSubs
                    ADD [RemoteDeviceName] NVARCHAR(50) NULL

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'HardwareSubs' and c.name = 'RemoteDeviceIndex')
                    ALTER TABLE HardwareSubs
                    ALTER COLUMN [RemoteDeviceIndex] INT NULL
                ELSE
                    ALTER TABLE HardwareSubs
                    ADD [RemoteDeviceIndex] INT NULL

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'HardwareSubs' and c.name = 'RemoteLineName')
                    ALTER TABLE HardwareSubs
                    ALTER COLUMN [RemoteLineName] NVARCHAR(50) NULL
                ELSE
                    ALTER TABLE HardwareSubs
                    ADD [RemoteLineName] NVARCHAR(50) NULL

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'HardwareSubs' and c.name = 'RemoteLineIndex')
                    ALTER TABLE HardwareSubs
                    ALTER COLUMN [RemoteLineIndex] INT NULL
                ELSE
                    ALTER TABLE HardwareSubs
                    ADD [RemoteLineIndex] INT NULL

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'HardwareSubs' and c.name = 'ServerID')
                    ALTER TABLE HardwareSubs
                    ALTER COLUMN [ServerID] INT NULL
                ELSE
                    ALTER TABLE HardwareSubs
                    ADD [ServerID] INT NULL

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'HardwareSubs' and c.name = 'LocalLineName')
                    ALTER TABLE HardwareSubs
                    ALTER COLUMN [LocalLineName] NVARCHAR(50) NULL
                ELSE
                    ALTER TABLE HardwareSubs
                    ADD [LocalLineName] NVARCHAR(50) NULL

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'HardwareSubs' and c.name = 'LocalColour')
                    ALTER TABLE HardwareSubs
                    ALTER COLUMN [LocalColour] INT NULL
                ELSE
                    ALTER TABLE HardwareSubs
                    ADD [LocalColour] INT NULL

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'HardwareSubs' and c.name = 'CaptureEnabled')                    
                    ALTER TABLE HardwareSubs
                    ALTER COLUMN [CaptureEnabled] INT NOT NULL
                ELSE
                    ALTER TABLE HardwareSubs
                    ADD [CaptureEnabled] INT NOT NULL DEFAULT (1)

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'HardwareSubs' and c.name = 'DisplayEnabled')
                    ALTER TABLE HardwareSubs
                    ALTER COLUMN [DisplayEnabled] INT NOT NULL
                ELSE
                    ALTER TABLE HardwareSubs
                    ADD [DisplayEnabled] INT NOT NULL DEFAULT (1)

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'HardwareSubs' and c.name = 'DisplayIndex')
                    ALTER TABLE HardwareSubs
                    ALTER COLUMN [DisplayIndex] INT NOT NULL
                ELSE
                    ALTER TABLE HardwareSubs
                    ADD [DisplayIndex] INT NOT NULL DEFAULT (1)

                           </Command>

        Dim sql As String = cmd.Value

        mstrLastError = ""

        Try

            Using cmdQuery As New SqlClient.SqlCommand(sql, conn)
                cmdQuery.ExecuteNonQuery()
            End Using

            'Running a query to ensure NON nullity of the UI column
            cmd = <Command>
                      UPDATE HardwareSubs SET CaptureEnabled = 1 WHERE CaptureEnabled IS NULL
                      UPDATE HardwareSubs SET DisplayEnabled = 1 WHERE DisplayEnabled IS NULL
                      UPDATE HardwareSubs SET DisplayIndex = 1 WHERE DisplayIndex IS NULL
                  </Command>
            ' This second batch has no USE but still runs in the logging database, because the
            ' first batch's USE changed the session on this same connection. It sets NULL UI
            ' columns to 1, the same value the column defaults give.
            sql = CStr(cmd)
            Using cmdQuery As New SqlClient.SqlCommand(sql, conn)
                cmdQuery.ExecuteNonQuery()
            End Using


            bOk = True

            'Creating Index
            CreateTableIndex("ML5_HardwareSubs", "dbo.HardwareSubs", {"LogId", "ServerId"}.ToList, Nothing, Unique:=False, Clustered:=False)

        Catch ex As Exception
            mstrLastError = ex.Message
            Call ___BRDebug.Append(ex.Message)
            bOk = False
        End Try

        functionReturnValue = bOk

        Call ___BRDebug.ExitMethod(DebugMode.Normal)
        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Applies the same pattern to LogSettings (LogID, Name, Value), plus an index on LogId and
    ''' Name, the pair that GetLogSetting, SetLogSetting and SetLogSettings filter on. No uniqueness
    ''' is declared, so only the upserts keep one row per name and log.
    ''' </summary>
    Private Function ValidateLogSettingsTable(ByRef conn As SqlClient.SqlConnection) As Boolean
        Call ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim functionReturnValue As Boolean

        Dim bOk As Boolean = False
        Dim cmd As XElement = <Command>
            USE MyriadLogging;
            IF NOT EXISTS(SELECT t.name FROM sys.tables t WHERE t.name = 'LogSettings')
                CREATE TABLE [LogSettings] (LogID INT NOT NULL, Name NVARCHAR(255) NOT NULL, Value NVARCHAR(255) NULL)
            ELSE
                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'LogSettings' and c.name = 'LogID')
                    ALTER TABLE LogSettings
                    ALTER COLUMN [LogID] INT NOT NULL
                ELSE
                    ALTER TABLE LogSettings
                    ADD [LogID] INT NOT NULL

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'LogSettings' and c.name = 'Name')
                    ALTER TABLE LogSettings
                    ALTER COLUMN [Name] NVARCHAR(255) NOT NULL
                ELSE
                    ALTER TABLE LogSettings
                    ADD [Name] NVARCHAR(255) NOT NULL

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'LogSettings' and c.name = 'Value')
                    ALTER TABLE LogSettings
                    ALTER COLUMN [Value] NVARCHAR(255) NULL
                ELSE
                    ALTER TABLE LogSettings
                    ADD [Value] NVARCHAR(255) NULL
                           </Command>

        Dim sql As String = cmd.Value

        mstrLastError = ""

        Try

            Using cmdQuery As New SqlClient.SqlCommand(sql, conn)
                cmdQuery.ExecuteNonQuery()
            End Using

            bOk = True

            'Creating Index
            CreateTableIndex("ML5_LogSettings", "dbo.LogSettings", {"LogId", "Name"}.ToList, Nothing, Unique:=False, Clustered:=False)

        Catch ex As Exception
            mstrLastError = ex.Message
            Call ___BRDebug.Append(ex.Message)
            bOk = False
        End Try

        functionReturnValue = bOk

        Call ___BRDebug.ExitMethod(DebugMode.Normal)
        Return functionReturnValue

    End Function

    ''' <summary>
    ''' Same as the LogSettings validator, for the LogInfo table that GetLogInfoSetting and
    ''' SetLogInfoSetting read and write.
    ''' </summary>
    Private Function ValidateLogInfoTable(ByRef conn As SqlClient.SqlConnection) As Boolean
        Call ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim functionReturnValue As Boolean

        Dim bOk As Boolean = False
        Dim cmd As XElement = <Command>
            USE MyriadLogging;
            IF NOT EXISTS(SELECT t.name FROM sys.tables t WHERE t.name = 'LogInfo')
                CREATE TABLE [LogInfo] (LogID INT NOT NULL, Name NVARCHAR(255) NOT NULL, Value NVARCHAR(255) NULL)
            ELSE
                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'LogInfo' and c.name = 'LogID')
                    ALTER TABLE LogInfo
                    ALTER COLUMN [LogID] INT NOT NULL
                ELSE
                    ALTER TABLE LogInfo
                    ADD [LogID] INT NOT NULL

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'LogInfo' and c.name = 'Name')
                    ALTER TABLE LogInfo
                    ALTER COLUMN [Name] NVARCHAR(255) NOT NULL
                ELSE
                    ALTER TABLE LogInfo
                    ADD [Name] NVARCHAR(255) NOT NULL

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'LogInfo' and c.name = 'Value')
                    ALTER TABLE LogInfo
                    ALTER COLUMN [Value] NVARCHAR(255) NULL
                ELSE
                    ALTER TABLE LogInfo
                    ADD [Value] NVARCHAR(255) NULL
                           </Command>

        Dim sql As String = cmd.Value

        mstrLastError = ""

        Try

            Using cmdQuery As New SqlClient.SqlCommand(sql, conn)
                cmdQuery.ExecuteNonQuery()
            End Using

            bOk = True

            'Creating Index
            CreateTableIndex("ML5_LogInfo", "dbo.LogInfo", {"LogID", "Name"}.ToList, Nothing, Unique:=False, Clustered:=False)

        Catch ex As Exception
            mstrLastError = ex.Message
            Call ___BRDebug.Append(ex.Message)
            bOk = False
        End Try

        functionReturnValue = bOk

        Call ___BRDebug.ExitMethod(DebugMode.Normal)
        Return functionReturnValue

    End Function

    ''' <summary>
    ''' Applies the same pattern to the EPG table, which has a BIGINT identity and a BIGINT
    ''' ParentId. Its index covers LogId together with the programme text, parent and time columns.
    ''' </summary>
    Private Function ValidateEPGTable(ByRef conn As SqlClient.SqlConnection) As Boolean
        Call ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim functionReturnValue As Boolean

        Dim bOk As Boolean = False
        Dim cmd As XElement = <Command>
            USE MyriadLogging;
            IF NOT EXISTS(SELECT t.name FROM sys.tables t WHERE t.name = 'EPG')
                CREATE TABLE [EPG] ([ID] BIGINT IDENTITY(1,1) PRIMARY KEY NOT NULL, [LogId] INT NOT NULL, [Reference] NVARCHAR(255) NULL, [StartTime] DATETIME2 NOT NULL, [EndTime] DATETIME2 NOT NULL, [ProgrammeTitle] NVARCHAR(255) NULL, [ProgrammeSubtitle] NVARCHAR(100) NULL, [ProgrammeDescription] NVARCHAR(255) NULL, [ParentId] BIGINT NULL, LastModified DATETIME2 NULL)
            ELSE
                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'EPG' and c.name = 'ID')
                    ALTER TABLE EPG
                    ALTER COLUMN [ID] BIGINT NOT NULL
                ELSE
                    ALTER TABLE EPG
                    ADD [ID] BIGINT IDENTITY(1,1) PRIMARY KEY NOT NULL

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'EPG' and c.name = 'LogId')
                    ALTER TABLE EPG
                    ALTER COLUMN LogId INT NOT NULL
                ELSE
                    ALTER TABLE EPG
                    ADD LogId INT NOT NULL

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'EPG' and c.name = 'Reference')
                    ALTER TABLE EPG
                    ALTER COLUMN [Reference] NVARCHAR(255) NULL
                ELSE
                    ALTER TABLE EPG
                    ADD [Reference] NVARCHAR(255) NULL

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'EPG' and c.name = 'ProgrammeTitle')
                    ALTER TABLE EPG
                    ALTER COLUMN ProgrammeTitle NVARCHAR(255) NULL
                ELSE
                    ALTER TABLE EPG
                    ADD ProgrammeTitle NVARCHAR(255) NULL

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'EPG' and c.name = 'ProgrammeSubtitle')
                    ALTER TABLE EPG
                    ALTER COLUMN ProgrammeSubtitle NVARCHAR(100) NULL
                ELSE
                    ALTER TABLE EPG
                    ADD ProgrammeSubtitle NVARCHAR(100) NULL

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'EPG' and c.name = 'StartTime')
                    ALTER TABLE EPG
                    ALTER COLUMN StartTime DATETIME2 NOT NULL
                ELSE
                    ALTER TABLE EPG
                    ADD StartTime DATETIME2 NOT NULL

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'EPG' and c.name = 'EndTime')
                    ALTER TABLE EPG
                    ALTER COLUMN EndTime DATETIME2 NOT NULL
                ELSE
                    ALTER TABLE EPG
                    ADD EndTime DATETIME2 NOT NULL

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'EPG' and c.name = 'ProgrammeDescription')
                    ALTER TABLE EPG
                    ALTER COLUMN ProgrammeDescription NVARCHAR(255) NULL
                ELSE
                    ALTER TABLE EPG
                    ADD ProgrammeDescription NVARCHAR(255) NULL

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'EPG' and c.name = 'ParentId')
                    ALTER TABLE EPG
                    ALTER COLUMN ParentId BIGINT NULL
                ELSE
                    ALTER TABLE EPG
                    ADD ParentId BIGINT NULL

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'EPG' and c.name = 'LastModified')
                    ALTER TABLE EPG
                    ALTER COLUMN LastModified DATETIME2 NULL
                ELSE
                    ALTER TABLE EPG
                    ADD LastModified DATETIME2 NULL

                           </Command>

        Dim sql As String = cmd.Value

        mstrLastError = ""

        Try

            Using cmdQuery As New SqlClient.SqlCommand(sql, conn)
                cmdQuery.ExecuteNonQuery()
            End Using

            bOk = True

            'Creating Index
            CreateTableIndex("ML5_EPG", "dbo.EPG", {"LogId", "ProgrammeTitle", "ProgrammeSubTitle", "ProgrammeDescription", "ParentId", "StartTime", "EndTime"}.ToList, Nothing, Unique:=False, Clustered:=False)


        Catch ex As Exception
            mstrLastError = ex.Message
            Call ___BRDebug.Append(ex.Message)
            bOk = False
        End Try

        functionReturnValue = bOk

        Call ___BRDebug.ExitMethod(DebugMode.Normal)
        Return functionReturnValue

    End Function

    ''' <summary>
    ''' Applies the same pattern to Segment, then swaps indexes. The index named ML5_Segment is
    ''' dropped, and ML5_New_Segment_Index is built on LogID, EndTime and StartTime with
    ''' Standardised and Archived included. These keys match the per-log, time-ordered reads in
    ''' GetLastSegmentEndTimeUTC and GetEarliestSegmentTime.
    ''' </summary>
    Private Function ValidateSegmentTable(ByRef conn As SqlClient.SqlConnection) As Boolean
        Call ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim functionReturnValue As Boolean

        Dim bOk As Boolean = False
        Dim cmd As XElement = <Command>
            USE MyriadLogging;
            IF NOT EXISTS(SELECT t.name FROM sys.tables t WHERE t.name = 'Segment')
                CREATE TABLE [Segment] ([ID] INT IDENTITY(1,1) PRIMARY KEY NOT NULL,LogID INT NULL,Filename NVARCHAR(255) NULL,PreviewFilename NVARCHAR(255) NULL,StartTime DATETIME2 NOT NULL, EndTime DATETIME2 NOT NULL, [Standardised] BIT NULL, [Archived] BIT NULL)
            ELSE
                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'Segment' and c.name = 'ID')
                    ALTER TABLE Segment
                    ALTER COLUMN [ID] INT NOT NULL
                ELSE
                    ALTER TABLE Segment
                    ADD [ID] INT IDENTITY(1,1) PRIMARY KEY NOT NULL

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'Segment' and c.name = 'LogID')
                    ALTER TABLE Segment
                    ALTER COLUMN [LogID] INT NOT NULL
                ELSE
                    ALTER TABLE Segment
                    ADD [LogID] INT NOT NULL

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'Segment' and c.name = 'Filename')
                    ALTER TABLE Segment
                    ALTER COLUMN [Filename] NVARCHAR(255) NULL
                ELSE
                    ALTER TABLE Segment
                    ADD [Filename] NVARCHAR(255) NULL

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'Segment' and c.name = 'PreviewFilename')
                    ALTER TABLE Segment
                    ALTER COLUMN [PreviewFilename] NVARCHAR(255) NULL
                ELSE
                    ALTER TABLE Segment
                    ADD [PreviewFilename] NVARCHAR(255) NULL

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'Segment' and c.name = 'StartTime')
                    ALTER TABLE Segment
                    ALTER COLUMN [StartTime] DATETIME2 NOT NULL
                ELSE
                    ALTER TABLE Segment
                    ADD [StartTime] DATETIME2 NOT NULL

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'Segment' and c.name = 'EndTime')
                    ALTER TABLE Segment
                    ALTER COLUMN [EndTime] DATETIME2 NOT NULL
                ELSE
                    ALTER TABLE Segment
                    ADD [EndTime] DATETIME2 NOT NULL

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'Segment' and c.name = 'Standardised')
                    ALTER TABLE Segment
                    ALTER COLUMN [Standardised] BIT NULL
                Else
                    ALTER TABLE Segment
                    ADD [Standardised] BIT NULL

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'Segment' and c.name = 'Archived')
                    ALTER TABLE Segment
                    ALTER COLUMN [Archived] BIT NULL
                Else
                    ALTER TABLE Segment
                    ADD [Archived] BIT NULL

                           </Command>

        Dim sql As String = cmd.Value

        mstrLastError = ""

        Try

            Using cmdQuery As New SqlClient.SqlCommand(sql, conn)
                cmdQuery.ExecuteNonQuery()
            End Using

            bOk = True

            'dropping the indexes with old names
            Try
                'Dropping the altered index
                sql = "DROP INDEX [ML5_Segment] ON [dbo].[Segment]"
                ' The drop runs on every validation. Its error, for instance when the old index is
                ' already gone, is ignored so it cannot fail the table check.
                Using cmdQuery As New SqlClient.SqlCommand(sql, conn)
                    cmdQuery.ExecuteNonQuery()
                End Using
            Catch ex As Exception

            End Try

            'Creating Index
            CreateTableIndex("ML5_New_Segment_Index", "dbo.Segment",
                             {"LogID", "EndTime", "StartTime"}.ToList,
                             {"Standardised", "Archived"}.ToList, Unique:=False, Clustered:=False)

        Catch ex As Exception
            mstrLastError = ex.Message
            Call ___BRDebug.Append(ex.Message)
            bOk = False
        End Try

        functionReturnValue = bOk

        Call ___BRDebug.ExitMethod(DebugMode.Normal)
        Return functionReturnValue

    End Function

    ''' <summary>
    ''' Applies the same pattern to Events, with an index on LogId, Type, SubType, StartTime and
    ''' EndTime. LogMetadataHasChanged and HardwareLineHasEvents filter on LogId and Type from that
    ''' list, and also on Source, which the index does not hold.
    ''' </summary>
    Private Function ValidateEventsTable(ByRef conn As SqlClient.SqlConnection) As Boolean
        Call ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim functionReturnValue As Boolean

        Dim bOk As Boolean = False
        Dim cmd As XElement = <Command>
            USE MyriadLogging;
            IF NOT EXISTS(SELECT t.name FROM sys.tables t WHERE t.name = 'Events')
                CREATE TABLE [Events] ([ID] BIGINT IDENTITY(1,1) PRIMARY KEY NOT NULL,LogID INT NOT NULL,Description NVARCHAR(255) NULL,Type INT NULL,SubType INT NULL,Source INT NULL,StartTime DATETIME2 NULL,EndTime DATETIME2 NULL,Title NVARCHAR(255) NULL,Artist NVARCHAR(255) NULL)
            ELSE
                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'Events' and c.name = 'ID')
                    ALTER TABLE Events
                    ALTER COLUMN [ID] BIGINT NOT NULL
                ELSE
                    ALTER TABLE Events
                    ADD [ID] BIGINT IDENTITY(1,1) PRIMARY KEY NOT NULL

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'Events' and c.name = 'LogID')
                    ALTER TABLE Events
                    ALTER COLUMN [LogID] INT NOT NULL
                ELSE
                    ALTER TABLE Events
                    ADD [LogID] INT NOT NULL

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'Events' and c.name = 'Description')
                    ALTER TABLE Events
                    ALTER COLUMN Description NVARCHAR(255) NULL
                ELSE
                    ALTER TABLE Events
                    ADD Description NVARCHAR(255) NULL

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'Events' and c.name = 'SubType')
                    ALTER TABLE Events
                    ALTER COLUMN SubType INT NULL
                ELSE
                    ALTER TABLE Events
                    ADD SubType INT NULL

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'Events' and c.name = 'Source')
                    ALTER TABLE Events
                    ALTER COLUMN [Source] INT NULL
                ELSE
                    ALTER TABLE Events
                    ADD [Source] INT NULL

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'Events' and c.name = 'Type')
                    ALTER TABLE Events
                    ALTER COLUMN [Type] INT NULL
                ELSE
                    ALTER TABLE Events
                    ADD [Type] INT NULL

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'Events' and c.name = 'StartTime')
                    ALTER TABLE Events
                    ALTER COLUMN [StartTime] DATETIME2 NULL
                ELSE
                    ALTER TABLE Events
                    ADD [StartTime] DATETIME2 NULL

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'Events' and c.name = 'EndTime')
                    ALTER TABLE Events
                    ALTER COLUMN [EndTime] DATETIME2 NULL
                ELSE
                    ALTER TABLE Events
                    ADD [EndTime] DATETIME2 NULL

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'Events' and c.name = 'Title')
                    ALTER TABLE Events
                    ALTER COLUMN [Title] NVARCHAR(255) NULL
                ELSE
                    ALTER TABLE Events
                    ADD [Title] NVARCHAR(255) NULL

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'Events' and c.name = 'Artist')
                    ALTER TABLE Events
                    ALTER COLUMN [Artist] NVARCHAR(255) NULL
                ELSE
                    ALTER TABLE Events
                    ADD [Artist] NVARCHAR(255) NULL

                           </Command>

        Dim sql As String = cmd.Value

        mstrLastError = ""

        Try

            Using cmdQuery As New SqlClient.SqlCommand(sql, conn)
                cmdQuery.ExecuteNonQuery()
            End Using

            bOk = True

            'Creating Index
            CreateTableIndex("ML5_Events", "dbo.Events", {"LogId", "Type", "SubType", "StartTime", "EndTime"}.ToList, Nothing, Unique:=False, Clustered:=False)

        Catch ex As Exception
            mstrLastError = ex.Message
            Call ___BRDebug.Append(ex.Message)
            bOk = False
        End Try

        functionReturnValue = bOk

        Call ___BRDebug.ExitMethod(DebugMode.Normal)
        Return functionReturnValue

    End Function

    ''' <summary>
    ''' Applies the same create-or-alter pattern to Notification, with no identity column and no
    ''' index.
    ''' </summary>
    Private Function ValidateNotificationTable(ByRef conn As SqlClient.SqlConnection) As Boolean
        Call ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim functionReturnValue As Boolean

        Dim bOk As Boolean = False
        ' InsertNotification writes one row per notification.
        Dim cmd As XElement = <Command>
            USE MyriadLogging;
            IF NOT EXISTS(SELECT t.name FROM sys.tables t WHERE t.name = 'Notification')
                CREATE TABLE [Notification] (Type INT NOT NULL,LogID INT NULL,Timestamp DATETIME2 NOT NULL,Data NVARCHAR(2000) NULL)
            ELSE
                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'Notification' and c.name = 'Type')
                    ALTER TABLE Notification
                    ALTER COLUMN [Type] INT NOT NULL
                ELSE
                    ALTER TABLE Notification
                    ADD [Type] INT NULL

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'Notification' and c.name = 'LogID')
                    ALTER TABLE Notification
                    ALTER COLUMN [LogID] INT NULL
                ELSE
                    ALTER TABLE Notification
                    ADD [LogID] INT NULL

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'Notification' and c.name = 'Timestamp')
                    ALTER TABLE Notification
                    ALTER COLUMN [Timestamp] DATETIME2 NOT NULL
                ELSE
                    ALTER TABLE Notification
                    ADD [Timestamp] DATETIME2 NULL

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'Notification' and c.name = 'Data')
                    ALTER TABLE Notification
                    ALTER COLUMN [Data] NVARCHAR(2000) NULL
                ELSE
                    ALTER TABLE Notification
                    ADD [Data] NVARCHAR(2000) NULL

                           </Command>

        Dim sql As String = cmd.Value

        mstrLastError = ""

        Try

            Using cmdQuery As New SqlClient.SqlCommand(sql, conn)
                cmdQuery.ExecuteNonQuery()
            End Using

            bOk = True

        Catch ex As Exception
            mstrLastError = ex.Message
            Call ___BRDebug.Append(ex.Message)
            bOk = False
        End Try

        functionReturnValue = bOk

        Call ___BRDebug.ExitMethod(DebugMode.Normal)
        Return functionReturnValue

    End Function

    ''' <summary>
    ''' Applies the same pattern to EventType, then appends one insert per EventTypeEnum member.
    ''' Each insert is guarded by IF NOT EXISTS on TypeID, so reruns add only new members.
    ''' </summary>
    Private Function ValidateEventTypesTable(ByRef conn As SqlClient.SqlConnection) As Boolean
        Call ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim functionReturnValue As Boolean
        Dim bOk As Boolean = False
        Dim cmd As XElement = <Command>
            USE MyriadLogging;
            IF NOT EXISTS(SELECT t.name FROM sys.tables t WHERE t.name = 'EventType')
                CREATE TABLE [EventType] ([ID] INT IDENTITY(1,1) PRIMARY KEY NOT NULL,TypeID INT NULL, Description NVARCHAR(50) NOT NULL)
            ELSE
                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'EventType' and c.name = 'ID')
                    ALTER TABLE EventType
                    ALTER COLUMN [ID] INT NOT NULL
                ELSE
                    ALTER TABLE EventType
                    ADD [ID] INT IDENTITY(1,1) PRIMARY KEY NOT NULL

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'EventType' and c.name = 'TypeID')
                    ALTER TABLE EventType
                    ALTER COLUMN [TypeID] INT NULL
                ELSE
                    ALTER TABLE EventType
                    ADD [TypeID] INT NULL

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'EventType' and c.name = 'Description')
                    ALTER TABLE EventType
                    ALTER COLUMN [Description] NVARCHAR(50) NOT NULL
                ELSE
                    ALTER TABLE EventType
                    ADD [Description] NVARCHAR(50) NOT NULL

                           </Command>

        Dim sql As String = cmd.Value

        Dim etypes As Integer() = CType([Enum].GetValues(GetType([Event].EventTypeEnum)), Integer())
        For Each etyp As Integer In etypes
            ' For the member Network with value n, the appended line reads IF NOT EXISTS (SELECT
            ' TypeID FROM EventType WHERE TypeID = n)INSERT INTO [EventType] (TypeId, Description)
            ' VALUES (n,'Network'). Existing rows are never updated, so renaming a member leaves
            ' the old Description stored.
            sql &= System.Environment.NewLine & "IF NOT EXISTS (SELECT TypeID FROM " &
                  "EventType WHERE TypeID = " & etyp & ")" &
                "INSERT INTO [EventType] (TypeId, Description) VALUES (" & etyp & ",'" &
                [Enum].GetName(GetType([Event].EventTypeEnum), etyp) & "')"
        Next

        mstrLastError = ""

        Try

            Using cmdQuery As New SqlClient.SqlCommand(sql, conn)
                cmdQuery.ExecuteNonQuery()
            End Using
            bOk = True

            'Creating Index
            CreateTableIndex("ML5_EventTypes", "dbo.EventType", {"TypeID", "Description"}.ToList, Nothing, Unique:=False, Clustered:=False)

        Catch ex As Exception
            mstrLastError = ex.Message
            Call ___BRDebug.Append(ex.Message)
            bOk = False
        End Try

        functionReturnValue = bOk

        Call ___BRDebug.ExitMethod(DebugMode.Normal)
        Return functionReturnValue

    End Function

    ''' <summary>
    ''' Applies the same pattern to EventSubType, seeded from EventSubTypeEnum. Every seeded row
    ''' gets the integer of EventTypeEnum.EventSubType as its TypeId, and the guard checks SubTypeId
    ''' alone.
    ''' </summary>
    Private Function ValidateEventSubTypesTable(ByRef conn As SqlClient.SqlConnection) As Boolean
        Call ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim functionReturnValue As Boolean

        Dim bOk As Boolean = False
        Dim cmd As XElement = <Command>
            USE MyriadLogging;
            IF NOT EXISTS(SELECT t.name FROM sys.tables t WHERE t.name = 'EventSubType')
                CREATE TABLE [EventSubType] ([ID] INT IDENTITY(1,1) PRIMARY KEY NOT NULL,TypeID INT NULL, SubTypeId INT NULL, Description NVARCHAR(50) NOT NULL)
            ELSE
                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'EventSubType' and c.name = 'ID')
                    ALTER TABLE EventSubType
                    ALTER COLUMN [ID] INT NOT NULL
                ELSE
                    ALTER TABLE EventSubType
                    ADD [ID] INT IDENTITY(1,1) PRIMARY KEY NOT NULL

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'EventSubType' and c.name = 'TypeID')
                    ALTER TABLE EventSubType
                    ALTER COLUMN [TypeID] INT NULL
                ELSE
                    ALTER TABLE EventSubType
                    ADD [TypeID] INT NULL

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'EventSubType' and c.name = 'SubTypeId')
                    ALTER TABLE EventSubType
                    ALTER COLUMN [SubTypeId] INT NULL
                ELSE
                    ALTER TABLE EventSubType
                    ADD [SubTypeId] INT NULL

                IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'EventSubType' and c.name = 'Description')
                    ALTER TABLE EventSubType
                    ALTER COLUMN [Description] NVARCHAR(50) NOT NULL
                ELSE
                    ALTER TABLE EventSubType
                    ADD [Description] NVARCHAR(50) NOT NULL

                           </Command>

        Dim sql As String = cmd.Value
        mstrLastError = ""

        Dim subTypes As Integer() = CType([Enum].GetValues(GetType([Event].EventSubTypeEnum)), Integer())
        For Each stype As Integer In subTypes
            ' The seed inserts are appended to the same batch as the table DDL, so one
            ' ExecuteNonQuery both creates or alters the table and seeds it.
            sql &= System.Environment.NewLine & "IF NOT EXISTS (SELECT [SubTypeId] FROM [EventSubType] WHERE [SubTypeID] = " & stype & ") " &
                                      "INSERT INTO [EventSubType] ([TypeId], [SubTypeId], [Description]) VALUES (" &
                                                    CInt([Event].EventTypeEnum.EventSubType) & "," & stype & ",'" & [Enum].GetName(GetType([Event].EventSubTypeEnum), stype) & "')"

        Next

        mstrLastError = ""

        Try

            Using cmdQuery As New SqlClient.SqlCommand(sql, conn)
                cmdQuery.ExecuteNonQuery()
            End Using
            bOk = True

            'Creating Index
            CreateTableIndex("ML5_EventSubTypes", "dbo.EventSubType", {"TypeID", "SubTypeId", "Description"}.ToList, Nothing, Unique:=False, Clustered:=False)

        Catch ex As Exception
            mstrLastError = ex.Message
            Call ___BRDebug.Append("Error inserting default values into EventSubType table : " & ex.Message)
            bOk = False
        End Try

        functionReturnValue = bOk

        Call ___BRDebug.ExitMethod(DebugMode.Normal)
        Return functionReturnValue

    End Function

#End Region

#Region "Database functions"
    ''' <summary>
    ''' Reads one LogInfo value on the caller's open connection. Default is returned when no row
    ''' matches or the query fails, but a row whose Value is NULL returns DBNull.Value, not Default.
    ''' The USE leaves the caller's connection in the logging database.
    ''' </summary>
    Public Function GetLogInfoSetting(ByRef openConnection As SqlConnection, ByRef LogID As Integer, ByRef Name As String, [Default] As Object) As Object
        Call ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim functionReturnValue As Object

        Dim msg As String

        Try
            Dim strTemp As String = "USE MyriadLogging;SELECT [Value] FROM [LogInfo] WHERE [LogID]=@LogId AND [Name]=@Name"

            Using oSqlCmd As New SqlCommand(strTemp, openConnection)
                oSqlCmd.Parameters.Add(New SqlClient.SqlParameter("@LogId", LogID))
                oSqlCmd.Parameters.Add(New SqlClient.SqlParameter("@Name", Name))

                Using oReader As SqlDataReader = oSqlCmd.ExecuteReader
                    If oReader.Read Then
                        functionReturnValue = oReader.Item("Value")
                    Else
                        functionReturnValue = [Default]
                    End If
                End Using
            End Using

        Catch ex As Exception
            functionReturnValue = [Default]
            msg = ex.Message
            Call ___BRDebug.Append(msg)

        End Try
        Call ___BRDebug.ExitMethod(DebugMode.Normal)
        Return functionReturnValue
    End Function
    ''' <summary>
    ''' Opens a connection from the Connection property for the overload above; Default is also
    ''' returned when opening fails.
    ''' </summary>
    Public Function GetLogInfoSetting(ByRef LogID As Integer, ByRef Name As String, [Default] As Object) As Object

        Call ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim functionReturnValue As Object
        Dim msg As String

        Try

            Using openConnection As New SqlConnection(Connection)
                openConnection.Open()

                functionReturnValue = GetLogInfoSetting(openConnection, LogID, Name, [Default])

            End Using

        Catch ex As Exception
            functionReturnValue = [Default]

            msg = ex.Message
            Call ___BRDebug.Append(msg)

        End Try

        Call ___BRDebug.ExitMethod(DebugMode.Normal)
        Return functionReturnValue

    End Function
    ''' <summary>
    ''' This method returns result from the log-specific table LogSettings
    ''' </summary>
    ''' <param name="openConnection">Connection object to be used</param>
    ''' <param name="LogID">Database Log Id</param>
    ''' <param name="Name">Setting 'Name'</param>
    ''' <param name="Default">The value to be returned if the operation fails</param>
    ''' <returns></returns>
    Public Function GetLogSetting(ByRef openConnection As SqlConnection, ByRef LogID As Integer, ByRef Name As String, [Default] As Object) As Object
        ' Performs the same lookup as GetLogInfoSetting, on the LogSettings table. It returns
        ' Default when there is no row or the query fails, and DBNull.Value for a NULL Value.
        Dim lTag As Integer = DebugMode.Detailed
        Call ___BRDebug.EnterMethod(lTag, $"LogID:{LogID}, Setting:{Name}")
        Dim functionReturnValue As Object

        Dim msg As String
        Try

            Dim strTemp As String = "USE MyriadLogging;SELECT [Value] FROM [LogSettings] WHERE [LogID]=@LogId AND [Name]=@Name"
            Using oSqlCmd As New SqlCommand(strTemp, openConnection)
                oSqlCmd.Parameters.Add(New SqlClient.SqlParameter("@LogId", LogID))
                oSqlCmd.Parameters.Add(New SqlClient.SqlParameter("@Name", Name))
                Using oReader As SqlDataReader = oSqlCmd.ExecuteReader
                    If oReader.Read Then
                        functionReturnValue = oReader.Item("Value")
                    Else
                        functionReturnValue = [Default]
                    End If
                End Using
            End Using

        Catch ex As Exception
            functionReturnValue = [Default]

            msg = ex.Message
            Call ___BRDebug.Append(msg)

        End Try
        Call ___BRDebug.ExitMethod(DebugMode.Normal)
        Return functionReturnValue
    End Function
    ''' <summary>
    ''' This method returns result from the log-specific table LogSettings
    ''' </summary>
    ''' <param name="LogID">Database Log Id</param>
    ''' <param name="Name">Setting 'Name'</param>
    ''' <param name="Default">The value to be returned if the operation fails</param>
    ''' <returns></returns>
    Public Function GetLogSetting(ByRef LogID As Integer, ByRef Name As String, [Default] As Object) As Object
        ' Opens a connection for the overload above and returns Default if opening fails.
        Call ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim functionReturnValue As Object
        Dim msg As String

        Try

            Using openConnection As New SqlConnection(Connection)
                openConnection.Open()

                functionReturnValue = GetLogSetting(openConnection, LogID, Name, [Default])

            End Using

        Catch ex As Exception
            functionReturnValue = [Default]

            msg = ex.Message
            Call ___BRDebug.Append(msg)

        End Try
        Call ___BRDebug.ExitMethod(DebugMode.Normal)
        Return functionReturnValue
    End Function
    ''' <summary>
    ''' This method reads a value from a dictionary store
    ''' </summary>
    ''' <param name="settings">Dictionary collection</param>
    ''' <param name="Name">Setting 'Name'</param>
    ''' <param name="Default">Default value to return if the operation fails</param>
    ''' <returns></returns>
    Public Function GetDictionarySetting(ByRef settings As Dictionary(Of String, String), ByRef Name As String, ByRef [Default] As Object) As Object

        ' Reads from a dictionary such as the one GetLogSettings returns, so a found value is the
        ' stored text, never DBNull. A Nothing dictionary or a missing key gives Default.
        If settings Is Nothing Then Return [Default]
        If Not settings.ContainsKey(Name) Then Return [Default]

        Dim functionReturnValue As Object = Nothing

        If settings.TryGetValue(Name, functionReturnValue) Then
            Return functionReturnValue
        Else
            Return [Default]
        End If


    End Function

    ''' <summary>
    ''' Gets all the settings for specified log
    ''' </summary>
    ''' <param name="LogId">Database Log Id</param>
    ''' <returns></returns>
    Public Function GetLogSettings(ByRef LogId As Integer) As Dictionary(Of String, String)
        ' Loads all Name/Value pairs of one log's settings, with NULL values as empty strings.
        ' Dictionary.Add throws on a repeated Name; the exception is traced, and the pairs read
        ' before it are returned.
        Call ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim out As New Dictionary(Of String, String)

        Try
            Using openConn As New SqlConnection(Connection)
                openConn.Open()
                Using sqlCmd As New SqlCommand("USE MyriadLogging;SELECT [Name],[Value] FROM [LogSettings] WHERE [LogId]=" & LogId, openConn)
                    Using sqlOutput As SqlClient.SqlDataReader = sqlCmd.ExecuteReader
                        While sqlOutput.Read
                            out.Add(sqlOutput("Name") & "", sqlOutput("Value") & "")
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Call ___BRDebug.Append("Exception in GetLogSettings: " & ex.Message)
        End Try

        Call ___BRDebug.ExitMethod(DebugMode.Normal)
        Return out
    End Function

    Public Function GetAppSettings() As Dictionary(Of String, String)
        Call ___BRDebug.EnterMethod(DebugMode.Normal)
        ' Loads every SettingsV5 Item/Value pair; this is the table where Validate seeds
        ' Playback.NetworkPathRoot. There is no USE, so Connection must name the logging database.
        ' A repeated Item stops the load the same way as in GetLogSettings.
        Dim out As New Dictionary(Of String, String)

        Try
            Using openConn As New SqlConnection(Connection)
                openConn.Open()
                Using sqlCmd As New SqlCommand("SELECT [Item],[Value] FROM [SettingsV5] ", openConn)
                    Using sqlOutput As SqlClient.SqlDataReader = sqlCmd.ExecuteReader
                        While sqlOutput.Read
                            out.Add(sqlOutput("Item") & "", sqlOutput("Value") & "")
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Call ___BRDebug.Append("Exception in GetAppSettings: " & ex.Message)
        End Try

        Call ___BRDebug.ExitMethod(DebugMode.Normal)
        Return out
    End Function
    ''' <summary>
    ''' This method stores the values of a dictionary store as settings of the log
    ''' </summary>
    ''' <param name="settings"></param>
    ''' <param name="LogId">Database Log Id</param>
    ''' <returns></returns>
    Public Function SetLogSettings(ByRef settings As Dictionary(Of String, String), ByRef LogId As Integer)
        ' Writes every pair in settings as an update-or-insert for the log, inside one
        ' ReadCommitted transaction from DatabaseFn.CreateTransactionScope. The connection opens
        ' inside the scope and enlists in it, so an exception before Complete rolls back all
        ' pairs. The batch has no USE, so Connection must name the logging database. Failures set
        ' LastError and return a boxed False.
        Call ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim functionReturnValue As Object

        Try
            Using tsScope As TransactionScope = DatabaseFn.CreateTransactionScope(System.Transactions.IsolationLevel.ReadCommitted)
                Using openConn As New SqlConnection(Connection)
                    openConn.Open()

                    ' A Nothing settings dictionary throws here, and the method ends returning
                    ' False.
                    For Each kvp In settings
                        ' LogId is embedded in the existence test and also bound as @LogId in the
                        ' statements; both carry the same integer.
                        Dim sql As XElement = <Command>
                                      IF EXISTS(SELECT [Name] FROM [LogSettings] WHERE Name=@Name AND [LogId]=<%= LogId %>)
                                        UPDATE [LogSettings] SET [Value]=@Value WHERE [Name]=@Name AND [LogId]=@LogId
                                      ELSE
                                        INSERT INTO [LogSettings] ([LogId],[Name],[Value]) VALUES (@LogId, @Name, @Value)
                                  </Command>
                        Using sqlCmd As New SqlClient.SqlCommand(sql.Value, openConn)
                            With sqlCmd.Parameters
                                .AddWithValue("@LogId", LogId)
                                .AddWithValue("@Name", kvp.Key)
                                .AddWithValue("@Value", kvp.Value)
                            End With
                            sqlCmd.ExecuteNonQuery()
                        End Using
                    Next

                    ' Called only after the last pair is written. Leaving the Using without it
                    ' discards every write in the set.
                    tsScope.Complete()
                End Using
            End Using

            functionReturnValue = True
        Catch ex As Exception
            mstrLastError = ex.Message
            Call ___BRDebug.Append(mstrLastError)

            functionReturnValue = False
        End Try
        Call ___BRDebug.ExitMethod(DebugMode.Normal)
        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Opens a connection for the overload below and returns False when opening fails.
    ''' </summary>
    Public Function SetLogSetting(ByRef LogID As Integer, ByRef Name As String, Value As String) As Boolean
        Call ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim functionReturnValue As Boolean

        Dim msg As String

        Try

            Using openConnection As New SqlConnection(Connection)
                openConnection.Open()
                functionReturnValue = SetLogSetting(openConnection, LogID, Name, Value)
            End Using

        Catch ex As Exception
            functionReturnValue = False
            msg = ex.Message
            Call ___BRDebug.Append(msg)

        End Try
        Call ___BRDebug.ExitMethod(DebugMode.Normal)
        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Upserts one LogSettings row for the name and log on the caller's open connection: it runs
    ''' UPDATE when a row exists and INSERT otherwise. If duplicate rows exist, the UPDATE changes
    ''' all of them. LogId is embedded as its integer text, while Name and Value travel as
    ''' parameters.
    ''' </summary>
    Public Function SetLogSetting(ByRef openConnection As SqlConnection, ByRef LogId As Integer, ByRef Name As String, Value As String) As Boolean
        Call ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim functionReturnValue As Boolean

        ' The value is bound as a parameter, so it is stored as given (Nothing as ""), and
        ' GetLogSetting hands back that stored text unchanged.
        Dim bEscapeType As Boolean = False
        Dim bWildcards As Boolean = False
        Value = ModCommon.EscapeSqlText(Value, bEscapeType, bWildcards)

        Dim msg As String

        Try

            Dim cmd As XElement = <Command>
                            USE MyriadLogging;
                            IF EXISTS(SELECT [Name] FROM [LogSettings] WHERE [Name] = @Name AND [LogId] = <%= LogId %>)
                                BEGIN
                                UPDATE [LogSettings] SET [Value] = @Value WHERE [Name]=@Name AND [LogId] = <%= LogId %>    
                                END
                            ELSE
                                INSERT INTO [LogSettings] ([LogId],[Name],[Value]) VALUES (<%= LogId %>,@Name,@Value)
                                      </Command>
            Using oSQLCmd As New SqlCommand(cmd.Value, openConnection)
                With oSQLCmd.Parameters
                    .Add(New SqlClient.SqlParameter("@Name", Name))
                    .Add(New SqlClient.SqlParameter("@Value", Value))
                End With
                oSQLCmd.ExecuteNonQuery()
            End Using
            functionReturnValue = True

        Catch ex As Exception
            functionReturnValue = False
            msg = ex.Message
            Call ___BRDebug.Append(msg)

        End Try
        Call ___BRDebug.ExitMethod(DebugMode.Normal)
        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Opens a connection for the shared overload below and returns False when opening fails.
    ''' </summary>
    Public Function SetLogInfoSetting(ByRef LogID As Integer, ByRef Name As String, Value As String) As Boolean
        Call ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim functionReturnValue As Boolean
        Dim msg As String

        Try

            Using openConnection As New SqlConnection(Connection)
                openConnection.Open()
                functionReturnValue = SetLogInfoSetting(openConnection, LogID, Name, Value)
            End Using

        Catch ex As Exception
            functionReturnValue = False
            msg = ex.Message
            Call ___BRDebug.Append(msg)

        End Try
        Call ___BRDebug.ExitMethod(DebugMode.Normal)
        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Shared, unlike SetLogSetting, so it runs on any open connection without an instance. The USE
    ''' in its batch switches that connection to the logging database.
    ''' </summary>
    Public Shared Function SetLogInfoSetting(ByRef openConnection As SqlConnection, ByRef LogId As Integer, ByRef Name As String, Value As String) As Boolean
        Call ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim functionReturnValue As Boolean

        Dim bEscapeType As Boolean = False
        Dim bWildcards As Boolean = False
        ' As in SetLogSetting, the value is stored as given (Nothing as "") through a parameter.
        ' The write is an update-or-insert on LogInfo keyed on Name and LogId.
        Value = ModCommon.EscapeSqlText(Value, bEscapeType, bWildcards)

        Dim msg As String

        Try

            Dim cmd As XElement = <Command>
                            USE MyriadLogging;
                            IF EXISTS(SELECT [Name] FROM [LogInfo] WHERE [Name] = @Name AND [LogId] = <%= LogId %>)
                                BEGIN
                                UPDATE [LogInfo] SET [Value] = @Value WHERE [Name]=@Name AND [LogId] = <%= LogId %>    
                                END
                            ELSE
                                INSERT INTO [LogInfo] ([LogId],[Name],[Value]) VALUES (<%= LogId %>,@Name,@Value)
                                      </Command>
            Using oSQLCmd As New SqlCommand(cmd.Value, openConnection)
                With oSQLCmd.Parameters
                    .Add(New SqlClient.SqlParameter("@Name", Name))
                    .Add(New SqlClient.SqlParameter("@Value", Value))
                End With
                oSQLCmd.ExecuteNonQuery()
            End Using
            functionReturnValue = True

        Catch ex As Exception
            functionReturnValue = False
            msg = ex.Message
            Call ___BRDebug.Append(msg)

        End Try
        Call ___BRDebug.ExitMethod(DebugMode.Normal)
        Return functionReturnValue
    End Function
#End Region

#End Region

    ''' <summary>
    ''' Stamps the database's last-accessed time in UTC, with a fixed software name, through
    ''' DatabaseFn.SetDatabaseLastAccessedAsync. The connection is opened synchronously before the
    ''' await. Exceptions inside the Try are swallowed without tracing, so a database failure never
    ''' faults the returned Task.
    ''' </summary>
    Public Shared Async Function UpdateDatabaseLastAccessedTime(connStr As String) As Task
        Call ___BRDebug.EnterMethod(DebugMode.Normal)
        Try
            Using connDatabase As New SqlConnection(connStr)
                connDatabase.Open()
                Await DatabaseFn.SetDatabaseLastAccessedAsync(connDatabase, DatabaseDescription.DatabaseTypeEnum.MyriadLogging, Now.ToUniversalTime, "GaldeLio Myriad Logging v5", True)
            End Using
        Catch ex As Exception

        End Try
        Call ___BRDebug.ExitMethod(DebugMode.Normal)
    End Function

    ''' <summary>
    ''' UI flags for one hardware line subscription, attached as the subscription's Tag by
    ''' LoadHardware and GetHardwareSubs. The values come from the HardwareSubs columns
    ''' DisplayIndex, CaptureEnabled and DisplayEnabled, and any nonzero flag number reads as True.
    ''' </summary>
    Public Class HardwareLineUiInfo
        Public Property DisplayIndex As Integer
        Public Property CaptureEnabled As Boolean
        Public Property DisplayInPlaybackEnabled As Boolean
    End Class

    ''' <summary>
    ''' Carries one hardware event through the HardwareSubs lookup, so that the line name the lookup
    ''' finds travels with the event into the insert.
    ''' </summary>
    Private Structure DBEvent
        Public [Event] As HardwareServiceCore5.HardwareEvent
        Public LocalLineName As String
    End Structure

End Class
