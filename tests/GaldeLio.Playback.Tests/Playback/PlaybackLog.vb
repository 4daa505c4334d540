Imports System.Data.SqlClient
Imports System.IO
Imports System.Threading

''' <summary>
''' A log for 006 on a SQL Server stand-in started in this process, in the logging database that 005's SQLDatabase builds. Today (local
''' time) it has audio from 09:00 to 10:00 and from 11:00 to 12:00, now-playing, silence and EPG rows; a second log
''' is marked deleted. Its audio folder is a local one, handed over as the catalogue's ClientOverridePath. No licence
''' row is made.
''' </summary>
Public Class PlaybackLog
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath, "pb-log-" & Guid.NewGuid.ToString("N"))
    Public ReadOnly Day As Date = Date.Today
    Public ReadOnly Name As String = "Studio " & Guid.NewGuid.ToString("N").Substring(0, 6)
    Public ReadOnly ConnectionString As String
    Public ReadOnly CatalogueFile As String
    Public ReadOnly LogId As Integer

    Public Sub New()
        Directory.CreateDirectory(Folder)
        Dim server As New SqlServer.TdsServer(Path.Combine(Folder, "sql"), 0)
        server.Start(False)
        Dim database As New SQLDatabase($"Data Source=127.0.0.1,{server.Port};User ID=demo;Password=demo;Connect Timeout=5")
        If Not database.Create(True) OrElse Not database.Validate() Then Throw New InvalidOperationException(database.LastError)
        ConnectionString = $"Data Source=127.0.0.1,{server.Port};Initial Catalog=MyriadLogging;User ID=demo;Password=demo;Connect Timeout=5"
        Using conn As New SqlConnection(ConnectionString)
            conn.Open()
            LogId = AddLog(conn, Name, 1)
            AddLog(conn, "Deleted " & Name, LogProgramStateEnum.lpsDeleted)
            For Each setting In {({"General.Description", "The demo log"}), ({"EPG.Enabled", "True"}), ({"NowPlayingMetadata.Enabled", "1"})}
                Exec(conn, "INSERT INTO [LogSettings] (LogID, Name, Value) VALUES (@Id, @Name, @Value)", "@Id", LogId, "@Name", setting(0), "@Value", setting(1))
            Next
            For Each hours In {({9, 10}), ({11, 12})}
                Dim file = $"seg{hours(0)}.opus"
                IO.File.WriteAllBytes(Path.Combine(Folder, file), {})
                Exec(conn, "INSERT INTO [Segment] (LogID, Filename, StartTime, EndTime) VALUES (@Id, @File, @Start, @End)",
                     "@Id", LogId, "@File", file, "@Start", At(hours(0), 0), "@End", At(hours(1), 0))
            Next
            AddEvent(conn, [Event].EventTypeEnum.Metadata, [Event].EventSubTypeEnum.NowPlaying, At(9, 5), At(9, 9), "First Song", "Morning Band")
            AddEvent(conn, [Event].EventTypeEnum.Metadata, [Event].EventSubTypeEnum.NowPlaying, At(11, 30), At(11, 34), "Second Song", "Evening Band")
            AddEvent(conn, [Event].EventTypeEnum.Silence, [Event].EventSubTypeEnum.None, At(11, 40), At(11, 41), "Silence", "")
            Exec(conn, "INSERT INTO [EPG] (LogId, Reference, StartTime, EndTime, ProgrammeTitle) VALUES (@Id, 'p1', @Start, @End, 'Breakfast Show')",
                 "@Id", LogId, "@Start", At(9, 0), "@End", At(10, 0))
        End Using
        Dim catalogue As New Catalogue
        catalogue.Items.Add(New Catalogue.CatalogueEntry(LogId, Name, ConnectionString) With {.ClientOverridePath = Folder})
        catalogue.Items.Add(New Catalogue.CatalogueEntry(LogId + 100, "Not in the database", ConnectionString))
        CatalogueFile = Path.Combine(Folder, "demo" & Catalogue.FileExtension)
        catalogue.Write(CatalogueFile)
    End Sub

    ''' <summary>A UTC time of the log's day, given in local hours and minutes.</summary>
    Public Function At(hour As Integer, minute As Integer) As Date
        Return Day.AddHours(hour).AddMinutes(minute).ToUniversalTime
    End Function

    Private Shared Function AddLog(conn As SqlConnection, name As String, state As Integer) As Integer
        Exec(conn, "INSERT INTO [Log] (Name, GUID, StreamType, SharePath, RequestedState) VALUES (@Name, @Guid, 1, 'Logs\Studio', @State)",
             "@Name", name, "@Guid", Guid.NewGuid.ToString, "@State", state)
        Using cmd As New SqlCommand("SELECT ID FROM [Log] WHERE Name = @Name", conn)
            cmd.Parameters.AddWithValue("@Name", name)
            Return CInt(cmd.ExecuteScalar())
        End Using
    End Function

    Private Sub AddEvent(conn As SqlConnection, type As [Event].EventTypeEnum, subType As [Event].EventSubTypeEnum, start As Date, [end] As Date, title As String, artist As String)
        Exec(conn, "INSERT INTO [Events] (LogID, Description, Title, Artist, Type, SubType, Source, StartTime, EndTime) VALUES (@Id, @Title, @Title, @Artist, @Type, @SubType, 0, @Start, @End)",
             "@Id", LogId, "@Title", title, "@Artist", artist, "@Type", CInt(type), "@SubType", CInt(subType), "@Start", start, "@End", [end])
    End Sub

    Friend Shared Sub Exec(conn As SqlConnection, sql As String, ParamArray values() As Object)
        Using cmd As New SqlCommand(sql, conn)
            For i = 0 To values.Length - 1 Step 2
                cmd.Parameters.AddWithValue(CStr(values(i)), values(i + 1))
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Shared sUi As Windows.Forms.WindowsFormsSynchronizationContext

    ''' <summary>
    ''' A view as the main window makes it, with the context of a thread that runs a message loop. Mono posts the work of
    ''' every such context to the thread that first used Windows Forms: this one, made before the tests' controls.
    ''' </summary>
    Public Shared Function NewView() As UIViewModel
        SyncLock GetType(PlaybackLog)
            If sUi Is Nothing Then
                Dim ready As New ManualResetEventSlim
                Dim ui As New Thread(Sub()
                                         sUi = New Windows.Forms.WindowsFormsSynchronizationContext
                                         ready.Set()
                                         Windows.Forms.Application.Run()
                                     End Sub) With {.IsBackground = True}
                ui.SetApartmentState(ApartmentState.STA)
                ui.Start()
                ready.Wait()
            End If
        End SyncLock
        Return New UIViewModel With {.SynchronisationContext = sUi}
    End Function

    ''' <summary>
    ''' Runs a test's work on the views' thread, as the main window's handlers run: the views' awaits come back to it,
    ''' and what the views send to it from the pool runs while it waits.
    ''' </summary>
    Public Shared Function OnUi(work As Func(Of Task)) As Task
        NewView()
        Dim done As New TaskCompletionSource(Of Boolean)
        sUi.Post(Async Sub(state)
                     Try
                         Await work()
                         done.SetResult(True)
                     Catch ex As Exception
                         done.SetException(ex)
                     End Try
                 End Sub, Nothing)
        Return done.Task
    End Function

    ''' <summary>The log as the catalogue gives it, opened by the view, once its day has loaded.</summary>
    Public Async Function OpenAsync(view As UIViewModel) As Task
        Assert.Equal(UIViewModel.LoadLastUsedLogsResultEnum.OK, Await view.LoadLogsFromCatalogue(CatalogueFile))
        Assert.True(Await view.LoadLog(view.AvailableLogs.Single), view.LastError)
        Dim waited = Stopwatch.StartNew
        While Not view.IsDayLoaded AndAlso waited.ElapsedMilliseconds < 10000
            Await Task.Delay(50)
        End While
        Assert.True(view.IsDayLoaded)
    End Function
End Class
