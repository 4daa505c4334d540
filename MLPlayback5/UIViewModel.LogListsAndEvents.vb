' Loads the lists of available logs and the events of the current log, each from SQL Server. Logs
' come either from a catalogue file, with each log's description then looked up in its own
' database, or from one database's [Log] table. Both loaders build a fresh collection on a worker
' thread, assign it to AvailableLogs, and then raise change notifications for HasLogs,
' AvailableLogs and CanSeeAllLogs. GetEvents reads one two-day window of events for mCurrentLog
' into the Events table.
Imports System.Collections.ObjectModel
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports GaldeLio.MLCore5

Partial Public Class UIViewModel
    Inherits ViewModel.ViewModelBase

    ''' <summary>
    ''' Load logs into AvailableLogs by reading from the catalogue file.
    ''' AvailableLogs is filtered by UserAccessLevel
    ''' </summary>
    ''' <param name="filename">The path and filename for the catalogue file</param>
    ''' <returns>Indication of outcome</returns>
    Public Async Function LoadLogsFromCatalogue(ByVal filename As String) As Task(Of LoadLastUsedLogsResultEnum)

        ' Written inside the worker lambda and read after the await, so the Task.Run result itself
        ' is not needed.
        Dim res As LoadLastUsedLogsResultEnum

        Await Task.Run(Function()
                           Try
                               ' Load up the catalogue
                               If Not CheckFileExists(filename) Then
                                   ' An early return here leaves AvailableLogs as it was.
                                   res = LoadLastUsedLogsResultEnum.CatalogueFileNotFound
                                   Return res
                               End If
                               Dim Catalogue As New Catalogue
                               If Not Catalogue.Read(filename) Then
                                   res = LoadLastUsedLogsResultEnum.LoadCatalogueError
                                   Return res
                               End If
                               ' filter on AccessLevel
                               Catalogue.Filter()
                               Dim logs As New ObservableCollection(Of LogConnectionInfo)
                               ' Each catalogue entry becomes a LogConnectionInfo with its own
                               ' connection string, carrying ClientOverridePath across.
                               logs.AddRange(Catalogue.Items.Select(Function(c) New MLCore5.LogConnectionInfo(c.ID, c.Name, c.ConnectionStr) With {.ClientOverridePath = c.ClientOverridePath}))
                               For Each n In logs
                                   ' One by one change connection string and bind to database working out description
                                   Try
                                       ' Each log is queried through its own connection string, so
                                       ' one log's database being down does not stop the others.
                                       Using SQLConn As New System.Data.SqlClient.SqlConnection(n.SQLConnection)
                                           SQLConn.Open()
                                           ' ISNULL turns a NULL value into an empty string, so a
                                           ' description row that exists but is NULL still gives a
                                           ' blank description.
                                           Using Cmd As New SqlCommand("SELECT ISNULL([Value],'') AS Description FROM [LogSettings] WHERE [Name] = 'General.Description' AND [LogID] = " & n.DatabaseID, SQLConn)
                                               Using dr As SqlDataReader = Cmd.ExecuteReader
                                                   ' With no matching settings row, Description keeps
                                                   ' whatever the constructor gave it.
                                                   If dr.Read Then
                                                       n.Description = dr("Description") & ""
                                                   End If
                                               End Using
                                           End Using
                                       End Using
                                   Catch ex As Exception
                                       ' suck up exceptions - primary reason is failure of DB - if cant get log settings then ignore
                                   End Try
                               Next
                               ' AvailableLogs is replaced only when the catalogue was read and
                               ' filtered without error.
                               AvailableLogs = logs
                               res = LoadLastUsedLogsResultEnum.OK
                           Catch ex As Exception
                               res = LoadLastUsedLogsResultEnum.LoadCatalogueError
                           End Try
                           Return res

                       End Function)

        ' Raised once the background work has finished, whatever the outcome, so bindings re-read
        ' the properties even when the list was left unchanged.
        Me.NotifyPropertyChanged("HasLogs")
        Me.NotifyPropertyChanged("AvailableLogs")
        Me.NotifyPropertyChanged("CanSeeAllLogs")

        Return res

    End Function

    ''' <summary>
    ''' Load logs into AvailableLogs by querying the specified database.
    ''' AvailableLogs is filtered by UserAccessLevel
    ''' </summary>
    ''' <param name="connectionStr">Sql connection string</param>
    Public Async Function LoadLogsFromDatabase(ByVal connectionStr As String) As Task(Of Boolean)

        Dim res As Boolean
        res = Await Task.Run(Function()

                                 Dim connected As Boolean
                                 Dim logs As New ObservableCollection(Of LogConnectionInfo)
                                 Dim sError As String = ""
                                 Using SQLConn As New System.Data.SqlClient.SqlConnection(connectionStr)
                                     ' The third argument receives any error text. That text is
                                     ' appended to the warning below.
                                     If QuickOpen(SQLConn, 5000, sError) Then
                                         ' Logs without a General.Description row are kept with an
                                         ' empty description; deleted logs are excluded.
                                         Dim sm3 As String = "SELECT [Log].[ID],[Log].[Name],ISNULL([LogSettings].[Value],'') AS [Description] FROM [Log] LEFT JOIN [LogSettings] ON [Log].[ID]  = [logSettings].[LogID] AND [LogSettings].[Name] = 'General.Description' WHERE [RequestedState] <> " & LogProgramStateEnum.lpsDeleted & " ORDER BY [Name]"
                                         Using cmd3 As New SqlCommand(sm3, SQLConn)
                                             Using dt As New DataTable
                                                 dt.Load(cmd3.ExecuteReader)
                                                 ' All entries share the one connection string passed
                                                 ' in; only ID, name and description differ.
                                                 logs.AddRange(dt.Rows.Cast(Of DataRow).Select(Function(r) New MLCore5.LogConnectionInfo(r("ID"), r("Name"), connectionStr) With {.Description = r("Description")}))
                                             End Using
                                         End Using
                                         connected = True
                                     Else
                                         Dim csb As New SqlConnectionStringBuilder(connectionStr)
                                         Dim sMsg As String = "Could not connect to " & csb.DataSource
                                         ' Length is used as a truth value, so the error text is
                                         ' added only when it is non-empty.
                                         If sError.Length Then sMsg &= Environment.NewLine & sError
                                         ' The temporary TopMost form is the message box's owner,
                                         ' so the warning appears above other windows even though
                                         ' it is raised from the worker thread.
                                         Using owner As New Form With {.TopMost = True}
                                             MessageBox.Show(owner, sMsg, My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                         End Using
                                         ' On failure, logs stays empty, and it is still assigned
                                         ' below. A failed connection therefore clears
                                         ' AvailableLogs.
                                         connected = False
                                     End If
                                 End Using

                                 ' Sort
                                 Dim tmp As List(Of MLCore5.LogConnectionInfo) = logs.ToList
                                 ' Re-sorts by LogName with String.Compare, so the final order
                                 ' follows that comparison rather than the database's ORDER BY
                                 ' collation.
                                 tmp.Sort(Function(a, b)
                                              Return String.Compare(a.LogName, b.LogName)
                                          End Function)

                                 ' A new collection is built from the sorted list because
                                 ' ObservableCollection has no sort of its own.
                                 logs = New ObservableCollection(Of MLCore5.LogConnectionInfo)(tmp)
                                 AvailableLogs = logs
                                 Return connected

                             End Function)

        Me.NotifyPropertyChanged("HasLogs")
        Me.NotifyPropertyChanged("AvailableLogs")
        Me.NotifyPropertyChanged("CanSeeAllLogs")

        Return res

    End Function

    Public Async Function GetEvents() As Task
        ' ASYNC
        Dim dt As New DataTable
        ' The window runs from CurrentDay to two days later, both converted to UTC. If CurrentDay
        ' is a local midnight, the window covers that day and the following one.
        Dim DayEnd As Date = CurrentDay.ToUniversalTime
        Dim DayStart As Date = CurrentDay.AddDays(2).ToUniversalTime

        Dim sm As String
        ' Any failure is absorbed. Events is then set to whatever dt holds, which is empty if the
        ' connection or query failed.
        Try

            Using SQLConn As New SqlConnection(ConnectionString)
                Await SQLConn.OpenAsync
                ' An event is selected when it starts no later than the window's end and ends no
                ' earlier than its start, or has no EndTime. An open-ended event that started last
                ' week therefore appears. The LEFT JOIN keeps events whose Source has no
                ' HardwareSubs row, leaving the hardware columns NULL.
                sm = String.Format(String.Format("SELECT [Events].[ID],
                           [Events].[Description],
                           [Events].[Title],
                           [Events].[Artist],
                           [Events].[Source],
                           [Events].[Type],
                           [Events].[SubType],
                           [Events].[StartTime],
                           [Events].[EndTime],
                           [HardwareSubs].ID As HWSubId,
                           [HardwareSubs].RemoteDeviceName,
                           [HardwareSubs].RemoteLineName,
                           [HardwareSubs].LocalLineName,
                           [HardwareSubs].LocalColour FROM [Events] LEFT JOIN [HardwareSubs] ON [Events].[Source] = [HardwareSubs].ID 
                           WHERE [Events].[LogId] = {0} 
                           And [Events].[StartTime] <= CONVERT(datetime2, '{1}') 
                           And ([Events].[EndTime] >= CONVERT(datetime2, '{2}') 
                           OR [Events].[EndTime] IS NULL) 
                           ORDER BY [Events].[StartTime]", mCurrentLog.DatabaseID, ToFixedFormat(DayStart, DateFormatEnum.dfYYYYMMDDHHMMSS), ToFixedFormat(DayEnd, DateFormatEnum.dfYYYYMMDDHHMMSS)))
                Using cmd As New SqlCommand(sm, SQLConn)
                    dt.Load(Await cmd.ExecuteReaderAsync)
                    ' Every column is made writable so rows in Events can be edited afterwards,
                    ' however Load set the column flags.
                    For Each c As DataColumn In dt.Columns
                        c.ReadOnly = False
                    Next
                End Using
            End Using

        Catch ex As Exception

        End Try

        ' Assigned outside the Try, so Events is always replaced, even when loading failed.
        Events = dt
    End Function

End Class
