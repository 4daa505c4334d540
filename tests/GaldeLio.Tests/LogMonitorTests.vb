Imports System.Configuration
Imports System.Data.SqlClient
Imports System.IO
Imports System.Threading
Imports System.Windows.Forms

''' <summary>The log monitor (004) against a logging database on the SQL Server stand-in.</summary>
Public Class LogMonitorTests
    ''' <summary>
    ''' All three fields are shared by every instance: the lock and flag make the constructor build
    ''' MonitorDb only once per process, and sFresh is the seeded time that the assertions compare
    ''' against.
    ''' </summary>
    Private Shared ReadOnly sLock As New Object
    Private Shared sReady As Boolean
    Private Shared sFresh As Date

    ''' <summary>Logs 1 to 5 and 7 of MonitorDb; log 6 has a fresh segment but no [Log] row.</summary>
    Public Sub New()
        StandInServer.Start()
        SyncLock sLock
            ' Later instances return here once the first instance has built and seeded the
            ' database.
            If sReady Then Return
            Using conn As New SqlConnection(StandInServer.ConnectionString())
                conn.Open()
                ' Segments ending at sFresh, 30 seconds ago, count as fresh, and @old is three
                ' hours earlier. Log 2 has only old segments, log 3 has none, log 4 has
                ' RequestedState 0, log 5 has RequestedState 2, and log 6 has no [Log] row; the
                ' theory rows expect each of these states.
                sFresh = Date.UtcNow.AddSeconds(-30)
                Using cmd As New SqlCommand("CREATE DATABASE MonitorDb; USE MonitorDb;
                    CREATE TABLE [Log] (ID INT NOT NULL, Name NVARCHAR(50) NULL, RequestedState INT NULL);
                    CREATE TABLE [LogSettings] (LogId INT NOT NULL, Name NVARCHAR(255) NOT NULL, Value NVARCHAR(255) NULL);
                    CREATE TABLE [Segment] (ID INT IDENTITY(1,1) PRIMARY KEY NOT NULL, LogId INT NULL, StartTime DATETIME2 NOT NULL, EndTime DATETIME2 NOT NULL);
                    CREATE TABLE [Events] (ID INT IDENTITY(1,1) PRIMARY KEY NOT NULL, LogId INT NULL, SubType INT NULL, StartTime DATETIME2 NULL, Description NVARCHAR(255) NULL, Title NVARCHAR(255) NULL, Artist NVARCHAR(255) NULL);
                    INSERT INTO [Log] (ID, Name, RequestedState) VALUES (1, 'Fresh', 1), (2, 'Late', 1), (3, 'Empty', 1), (4, 'Stopped', 0), (5, 'Deleted', 2), (7, 'Untitled', 1);
                    INSERT INTO [LogSettings] (LogId, Name, Value) VALUES (1, 'NowPlayingMetadata.Enabled', '1'), (1, 'DAB.Enabled', '0'), (7, 'NowPlayingMetadata.Enabled', '1');
                    INSERT INTO [Segment] (LogId, StartTime, EndTime) VALUES (1, @old, @fresh), (2, @old, @old), (4, @old, @fresh), (5, @old, @fresh), (6, @old, @fresh), (7, @old, @fresh);
                    INSERT INTO [Events] (LogId, SubType, StartTime, Description, Title, Artist) VALUES (1, 5, @fresh, 'Song', 'Morning Song', 'The Band'), (7, 5, @fresh, 'News at one', NULL, NULL)", conn)
                    ' The parameters serve the whole multi-statement batch, so the segment and
                    ' event times line up with sFresh exactly.
                    cmd.Parameters.AddWithValue("@fresh", sFresh)
                    cmd.Parameters.AddWithValue("@old", sFresh.AddHours(-3))
                    cmd.ExecuteNonQuery()
                End Using
            End Using
            sReady = True
        End SyncLock
    End Sub

    ''' <summary>
    ''' A given server replaces only the host and keeps the port after the comma: DataSource "h,P"
    ''' with "localhost" becomes "localhost,P". DataSource must contain a comma.
    ''' </summary>
    Private Shared Function Connection(Optional server As String = Nothing) As String
        Dim cs As New SqlConnectionStringBuilder(StandInServer.ConnectionString("MonitorDb"))
        If server IsNot Nothing Then cs.DataSource = server & "," & cs.DataSource.Split(","c)(1)
        Return cs.ToString()
    End Function

    ''' <summary>Runs a UI job on this thread as the program's own message loop would, until done.</summary>
    Private Shared Sub WithUi(job As Action(Of Func(Of Func(Of Boolean), Boolean)))
        Dim previous = SynchronizationContext.Current
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        Try
            job(Function(done)
                    Dim sw = Stopwatch.StartNew()
                    While Not done() AndAlso sw.ElapsedMilliseconds < 30000
                        Application.DoEvents()
                        Thread.Sleep(10)
                    End While
                    Return done()
                End Function)
        Finally
            SynchronizationContext.SetSynchronizationContext(previous)
        End Try
    End Sub

    ''' <summary>
    ''' The search reaches nested controls; Single throws unless exactly one control has the name.
    ''' </summary>
    Private Shared Function Find(Of T As Control)(parent As Control, name As String) As T
        Return DirectCast(parent.Controls.Find(name, True).Single(), T)
    End Function

    <Theory>
    <InlineData(1, Nothing, GaldeLio.Log.StateEnum.Ok, "OK")>
    <InlineData(2, Nothing, GaldeLio.Log.StateEnum.LateFile, "The last recorded file was at ")>
    <InlineData(3, Nothing, GaldeLio.Log.StateEnum.Deleted, "Log does not exist in the database.")>
    <InlineData(4, Nothing, GaldeLio.Log.StateEnum.Stopped, "Log is stopped")>
    <InlineData(5, Nothing, GaldeLio.Log.StateEnum.Deleted, "Log does not exist in the database.")>
    <InlineData(6, Nothing, GaldeLio.Log.StateEnum.Deleted, "Log does not exist in the database.")>
    <InlineData(7, Nothing, GaldeLio.Log.StateEnum.Ok, "OK")>
    <InlineData(1, "127.0.0.1,1", GaldeLio.Log.StateEnum.Exception, " An exception occurred while attempting to read the Log: ")>
    Public Sub CheckLogTakesTheStateFromSegmentsAndRequestedState(id As Integer, deadServer As String, expected As GaldeLio.Log.StateEnum, message As String)
        Dim cs = Connection()
        If deadServer IsNot Nothing Then cs = New SqlConnectionStringBuilder(cs) With {.DataSource = deadServer}.ToString()
        WithUi(Sub(pump)
                   Using form As New Form, row As New GaldeLio.Log
                       ' The row is placed on a shown form before CheckLog runs, so it lives
                       ' inside a real window as in the program.
                       form.Controls.Add(row)
                       form.Show()
                       row.LogInfo = New GaldeLio.LogStateInfo With {.Log = New LogConnectionInfo(id, "Log " & id, cs)}
                       Dim check = row.CheckLog()
                       Assert.True(pump(Function() check.IsCompleted))
                       ' A failure must show in State and lblError; the task itself must not
                       ' fault.
                       Assert.Null(check.Exception)
                       Assert.Equal(expected, row.State)
                       Assert.StartsWith(message, Find(Of Label)(row, "lblError").Text)
                       Dim lastFile = Find(Of Label)(row, "lblLastFile").Text
                       If id = 1 AndAlso deadServer Is Nothing Then
                           ' The settings show the now-playing line only, with the latest item's title and artist.
                           Assert.Equal(sFresh.ToLocalTime.ToString("HH:mm"), lastFile)
                           Assert.Equal("Morning Song by The Band", Find(Of Label)(row, "lblNowPlaying").Text)
                           Assert.True(Find(Of Label)(row, "lblNowPlaying").Visible)
                           Assert.False(Find(Of Label)(row, "lblDAB").Visible)
                       ElseIf id = 7 Then
                           ' A now-playing item with no title or artist shows its description.
                           Assert.Equal("News at one", Find(Of Label)(row, "lblNowPlaying").Text)
                       ElseIf id = 3 OrElse deadServer IsNot Nothing Then
                           ' With no segment, or no answer from the server, the last-file label
                           ' shows "--:--".
                           Assert.Equal("--:--", lastFile)
                       End If
                   End Using
               End Sub)
    End Sub

    ''' <summary>
    ''' Starts the monitor as its user does, with "Load last Catalogue on launch" set: three servers, one
    ''' with its logs fine (a stopped log is no error), one, named in two cases, with one log late, one dead.
    ''' </summary>
    Private Shared Sub WithMonitor(check As Action(Of GaldeLio.frmMain))
        Dim cat = Path.Combine(Path.GetTempPath(), "monitor-" & Guid.NewGuid().ToString("N") & ".cat")
        File.WriteAllText(cat, String.Join(vbCrLf,
            "[01]", "ID=1", "Name=Fresh", "Connection=" & Connection("127.0.0.1"),
            "[02]", "ID=4", "Name=Stopped", "Connection=" & Connection("127.0.0.1"),
            "[03]", "ID=1", "Name=Fresh B", "Connection=" & Connection("localhost"),
            "[04]", "ID=2", "Name=Late B", "Connection=" & Connection("LOCALHOST"),
            "[05]", "ID=1", "Name=Dead", "Connection=Data Source=127.0.0.1,1;Initial Catalog=MonitorDb;User ID=x;Password=x"))
        ' The settings object is reached through reflection, by type name, from frmMain's
        ' assembly.
        Dim settings = DirectCast(GetType(GaldeLio.frmMain).Assembly.GetType("GaldeLio.My.MySettings").GetProperty("Default").GetValue(Nothing), ApplicationSettingsBase)
        settings("LoadLastCatalogueFile") = True
        settings("LastCatalogueFile") = cat
        ' The file stays: its folder's watcher lives on after the form, and a delete would reach it.
        WithUi(Sub(pump)
                   Using form As New GaldeLio.frmMain
                       form.Show()
                       Dim status = DirectCast(Find(Of StatusStrip)(form, "ssStatus").Items("lblStatus"), ToolStripStatusLabel)
                       ' The monitor is ready once the status label says "Ready"; the assertions
                       ' wait for it.
                       Assert.True(pump(Function() status.Text = "Ready"))
                       ' Loading the catalogue must leave the stored path unchanged.
                       Assert.Equal(cat, settings("LastCatalogueFile"))
                       check(form)
                   End Using
               End Sub)
    End Sub

    Private Shared Function Servers(form As GaldeLio.frmMain, view As String) As List(Of GaldeLio.Server)
        ' Sorting by trimmed upper-case name gives a fixed order and places the "localhost" and
        ' "LOCALHOST" entries under one server.
        Return Find(Of Control)(form, view).Controls.OfType(Of GaldeLio.Server).OrderBy(Function(s) s.ServerInfo.InstanceName.Trim.ToUpper).ToList()
    End Function

    Private Shared Function LogNames(server As GaldeLio.Server) As String()
        Return Find(Of Control)(server, "pnlLogs").Controls.OfType(Of GaldeLio.Log).Select(Function(l) l.LogInfo.Log.LogName).ToArray()
    End Function

    <Fact>
    Public Sub StartLoadsTheLastCatalogueWithItsLogsGroupedByServer()
        WithMonitor(Sub(form)
                        Assert.EndsWith(".cat]", form.Text)
                        Dim detail = Servers(form, "ctlDetailView")
                        ' Ports differ between servers, so each name keeps only its host and a
                        ' trailing comma.
                        Assert.Equal({"127.0.0.1,", "127.0.0.1,", "LOCALHOST,"}, detail.Select(Function(s) s.ServerInfo.InstanceName.Trim.ToUpper.Split(","c)(0) & ",").ToArray())
                        Assert.Equal({"Dead"}, LogNames(detail(0)))
                        Assert.Equal({"Fresh", "Stopped"}, LogNames(detail(1)))
                        Assert.Equal({"Fresh B", "Late B"}, LogNames(detail(2)))
                        Assert.Equal(3, Servers(form, "ctlServerView").Count)
                    End Sub)
    End Sub

    <Fact>
    Public Sub CheckRollsEachServerUpFromItsLogs()
        WithMonitor(Sub(form)
                        ' The states follow Servers' order: Dead fails, Fresh with Stopped is all
                        ' okay since a stopped log is no error, and Fresh B with Late B is only
                        ' partly okay.
                        Dim expected = {GaldeLio.Server.StateEnum.AllFailed, GaldeLio.Server.StateEnum.AllOkay, GaldeLio.Server.StateEnum.SomeOkay}
                        Assert.Equal(expected, Servers(form, "ctlDetailView").Select(Function(s) s.State).ToArray())
                        Assert.Equal(expected, Servers(form, "ctlServerView").Select(Function(s) s.State).ToArray())
                    End Sub)
    End Sub
End Class
