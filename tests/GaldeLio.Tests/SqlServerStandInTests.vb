Imports System.Data.SqlClient
Imports System.IO

''' <summary>The SQL Server stand-in (stubs/SqlServer), started once in this process on a free port with a fresh data folder.</summary>
Public Class StandInServer
    Private Shared sServer As SqlServer.TdsServer
    Private Shared ReadOnly sLock As New Object

    Public Shared Sub Start()
        SyncLock sLock
            If sServer IsNot Nothing Then Return
            Dim data = Path.Combine(Path.GetTempPath(), "standin-" & Guid.NewGuid().ToString("N"))
            sServer = New SqlServer.TdsServer(data, 0)
            sServer.Start(True)
            AddHandler AppDomain.CurrentDomain.ProcessExit, Sub()
                                                                sServer.Stop()
                                                                Try
                                                                    Directory.Delete(data, True)
                                                                Catch ex As IOException
                                                                End Try
                                                            End Sub
        End SyncLock
    End Sub

    Public Shared Function ConnectionString(Optional database As String = "master") As String
        Return $"Data Source=127.0.0.1,{sServer.Port};Initial Catalog={database};User ID=LogUser;Password=secret;Persist Security Info=False;Connect Timeout=5;ConnectRetryCount=0"
    End Function
End Class

''' <summary>Statements of the programs whose parts do not build yet (006, 004, 001), as they send them.</summary>
Public Class ProgramStatementTests
    Private ReadOnly mConnection As String

    Public Sub New()
        StandInServer.Start()
        mConnection = StandInServer.ConnectionString()
    End Sub

    Private Shared Function Exec(conn As SqlConnection, sql As String, ParamArray values() As Object) As Integer
        Using cmd As New SqlCommand(sql, conn)
            For i = 0 To values.Length - 1 Step 2
                cmd.Parameters.AddWithValue(CStr(values(i)), values(i + 1))
            Next
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    <Fact>
    Public Sub ProgramsReachTheServerByInstanceNameAndGetTheirDatabaseBack()
        Dim cs As New SqlConnectionStringBuilder(mConnection) With {.DataSource = "localhost\SQLEXPRESS"}
        Using conn As New SqlConnection(cs.ToString())
            conn.Open()
            Exec(conn, "IF NOT EXISTS(SELECT name FROM sys.databases WHERE name = 'PoolDb') CREATE DATABASE PoolDb")
        End Using
        cs.InitialCatalog = "PoolDb"
        ' A pooled connection left in master by USE is reset to its own database.
        Using conn As New SqlConnection(cs.ToString())
            conn.Open()
            Exec(conn, "USE master")
        End Using
        Using conn As New SqlConnection(cs.ToString()), cmd As New SqlCommand("SELECT name FROM sys.databases WHERE database_id = DB_ID()", conn)
            conn.Open()
            Assert.Equal("PoolDb", cmd.ExecuteScalar())
        End Using
        ' The server dialogs' test connection: a missing database is login error 4060.
        cs.InitialCatalog = "NoSuchDb"
        Dim ex = Assert.Throws(Of SqlException)(Sub() Call New SqlConnection(cs.ToString()).Open())
        Assert.Equal(4060, ex.Number)
        Assert.Equal(-2146232060, ex.HResult)
    End Sub

    <Fact>
    Public Sub PlaybackLogListDaysAndSearches()
        Using conn As New SqlConnection(mConnection)
            conn.Open()
            Exec(conn, "CREATE DATABASE PlayDb; USE PlayDb;
                CREATE TABLE [Log] (ID INT IDENTITY(1,1) PRIMARY KEY NOT NULL, Name NVARCHAR(50) NULL);
                CREATE TABLE [LogSettings] (LogID INT NOT NULL, Name NVARCHAR(255) NOT NULL, Value NVARCHAR(255) NULL);
                CREATE TABLE [Segment] ([ID] INT IDENTITY(1,1) PRIMARY KEY NOT NULL, LogID INT NULL, StartTime DATETIME2 NOT NULL, EndTime DATETIME2 NOT NULL);
                CREATE TABLE [EventType] ([ID] INT IDENTITY(1,1) PRIMARY KEY NOT NULL, TypeID INT NULL, Description NVARCHAR(50) NOT NULL);
                CREATE TABLE [EventSubType] ([ID] INT IDENTITY(1,1) PRIMARY KEY NOT NULL, TypeID INT NULL, SubTypeId INT NULL, Description NVARCHAR(50) NOT NULL);
                INSERT INTO [Log] (Name) VALUES ('b log'), ('A log');
                INSERT INTO [LogSettings] (LogID, Name, Value) VALUES (1, 'General.Description', 'Studio B');
                INSERT INTO [EventType] (TypeID, Description) VALUES (1, 'Metadata'), (2, 'Silence');
                INSERT INTO [EventSubType] (TypeID, SubTypeId, Description) VALUES (1, 5, 'Now Playing')")
            ' 006 frmServer.vb / UIViewModel.7.vb: ORDER BY [Name] binds to the select list although both tables have a Name.
            Using cmd As New SqlCommand("SELECT [Log].[ID],[Log].[Name],ISNULL([Value],'') AS Description FROM [Log] LEFT JOIN [LogSettings] ON [Log].[ID] = [LogSettings].[LogId] AND [LogSettings].[Name] = 'General.Description' ORDER BY [Name]", conn)
                Dim table As New DataTable()
                table.Load(cmd.ExecuteReader())
                Assert.Equal({"A log", "b log"}, table.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Name"))).ToArray())
                Assert.Equal("Studio B", table.Rows(1)("Description"))
            End Using
            ' 006 frmOptions.vb: a RIGHT join, with a name glued to FROM.
            Using cmd As New SqlCommand("SELECT [EventType].[Description], COALESCE([EventsubType].[Description], [EventType].[Description], 'none') AS Sub, [EventsubType].[SubTypeID]FROM [EventSubType] RIGHT JOIN [EventType] ON [EventType].[TypeID] = [EventSubType].[TypeID] ORDER BY [EventType].[TypeID]", conn)
                Dim table As New DataTable()
                table.Load(cmd.ExecuteReader())
                Assert.Equal({"Now Playing", "Silence"}, table.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Sub"))).ToArray())
            End Using
            ' 006 UIViewModel.2.vb GetRecurrentRanges: Monday 2 March 2026 23:00 and Tuesday 08:00, weeks starting on Monday.
            Exec(conn, "INSERT INTO [Segment] (LogID, StartTime, EndTime) VALUES (1, @a, @b), (1, @c, @d)",
                 "@a", "2026-03-02 23:00:00.1234567", "@b", "2026-03-02 23:30:00.0000000", "@c", New Date(2026, 3, 3, 8, 0, 0), "@d", New Date(2026, 3, 3, 9, 0, 0))
            Using cmd As New SqlCommand("DECLARE @DefaultDateFirst int; SET @DefaultDateFirst = @@datefirst; SET datefirst 1;
                SELECT MIN([StartTime]) AS ST,MAX([EndTime]) AS ET, 'Recurrent' AS DESCR FROM [Segment]
                WHERE [StartTime] <= CONVERT(datetime2, '2026-03-04 00:00:00.000') AND [EndTime] >= CONVERT(datetime2, '2026-03-01 00:00:00.000') AND LogId = 1
                AND (CAST([StartTime] AS TIME) <= CAST('23:59:00' AS TIME) AND CAST([EndTime] AS TIME) >= CAST('00:00:00' AS TIME))
                AND (DATEPART(dw, [StartTime]) IN (1,2) OR DATEPART(dw, [EndTime]) IN (1,2))
                GROUP BY DATEADD(DAY, 0, DATEDIFF(DAY, 0, [StartTime])) ORDER BY ST; SET datefirst @DefaultDateFirst; SELECT @@datefirst", conn)
                Using r = cmd.ExecuteReader()
                    Assert.True(r.Read())
                    Assert.Equal(New Date(2026, 3, 2, 23, 0, 0).AddTicks(1234567), r.GetDateTime(0))
                    Assert.True(r.Read())
                    Assert.Equal(New Date(2026, 3, 3, 9, 0, 0), r.GetDateTime(1))
                    Assert.False(r.Read())
                    Assert.True(r.NextResult())
                    Assert.True(r.Read())
                    Assert.Equal(7, r.GetInt32(0))
                End Using
            End Using
        End Using
    End Sub
End Class
