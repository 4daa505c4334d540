Imports System.Data.SqlClient
Imports System.IO

''' <summary>The SQL Server stand-in (stubs/SqlServer), started in this process, reached through Mono's own SqlClient.</summary>
Public Class StandInServer
    Private Shared sServer As SqlServer.TdsServer
    Private Shared ReadOnly sLock As New Object

    ''' <summary>Starts the stand-in once, on a free port with a fresh data folder, and makes the test database.</summary>
    Public Shared Function Start() As SqlServer.TdsServer
        SyncLock sLock
            If sServer Is Nothing Then
                Dim data = Path.Combine(Path.GetTempPath(), "standin-" & Guid.NewGuid().ToString("N"))
                sServer = New SqlServer.TdsServer(data, 0)
                sServer.Start(True)
                Using conn As New SqlConnection(ConnectionString("master"))
                    conn.Open()
                    Using cmd As New SqlCommand("CREATE DATABASE LogDb", conn)
                        cmd.ExecuteNonQuery()
                    End Using
                End Using
            End If
            Return sServer
        End SyncLock
    End Function

    Public Shared Function ConnectionString(Optional database As String = "LogDb") As String
        Dim port = If(sServer Is Nothing, 0, sServer.Port)
        Return $"Data Source=127.0.0.1,{port};Initial Catalog={database};User ID=LogUser;Password=secret;Persist Security Info=False;Connect Timeout=5;ConnectRetryCount=0"
    End Function
End Class

Public Class SqlServerStandInTests
    Private ReadOnly mConnection As String

    Public Sub New()
        StandInServer.Start()
        mConnection = StandInServer.ConnectionString()
    End Sub

    Private Function Open() As SqlConnection
        Dim conn As New SqlConnection(mConnection)
        conn.Open()
        Return conn
    End Function

    Private Shared Function Exec(conn As SqlConnection, sql As String, ParamArray values() As Object) As Integer
        Using cmd As New SqlCommand(sql, conn)
            For i = 0 To values.Length - 1 Step 2
                cmd.Parameters.AddWithValue(CStr(values(i)), values(i + 1))
            Next
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    Private Shared Function Scalar(conn As SqlConnection, sql As String, ParamArray values() As Object) As Object
        Using cmd As New SqlCommand(sql, conn)
            For i = 0 To values.Length - 1 Step 2
                cmd.Parameters.AddWithValue(CStr(values(i)), values(i + 1))
            Next
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Private Shared Function Number(action As Action) As Integer
        Return Assert.Throws(Of SqlException)(action).Number
    End Function

    ' The table script shape of SQLDatabase.Validate: create, or re-assert each column.
    Private Const SegmentScript As String = "USE LogDb;
        IF NOT EXISTS(SELECT t.name FROM sys.tables t WHERE t.name = 'Seg')
            CREATE TABLE [Seg] (ID INT IDENTITY(1,1) PRIMARY KEY NOT NULL, LogID INT NULL, Filename NVARCHAR(255) NULL, StartTime DATETIME2 NOT NULL, EndTime DATETIME2 NOT NULL, Standardised BIT NULL)
        ELSE
            IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'Seg' and c.name = 'LogID')
                ALTER TABLE Seg ALTER COLUMN [LogID] INT NOT NULL
            ELSE
                ALTER TABLE Seg ADD [LogID] INT NOT NULL
        IF EXISTS(SELECT c.name FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = 'Seg' and c.name = 'Archived')
            ALTER TABLE Seg ALTER COLUMN [Archived] BIT NULL
        ELSE
            ALTER TABLE Seg ADD [Archived] BIT NULL"

    <Fact>
    Public Sub TableScriptsRunTwiceAndReportTheErrorsTheCodeTests()
        Using conn = Open()
            Exec(conn, SegmentScript)
            Exec(conn, SegmentScript)
            Assert.Equal(7, CInt(Scalar(conn, "SELECT count(c.name) FROM sys.tables t LEFT JOIN sys.columns c ON t.object_id = c.object_id WHERE t.name = @t", "@t", "seg")))
            Assert.Equal(1, CInt(Scalar(conn, "SELECT count(name) from sys.tables WHERE NAME=@TableName AND TYPE = 'U'", "@TableName", "SEG")))
            Dim index = "USE LogDb; IF EXISTS(SELECT name FROM sys.indexes WHERE name = 'IX_Seg') DROP INDEX dbo.Seg.IX_Seg
                CREATE NONCLUSTERED INDEX IX_Seg ON LogDb.dbo.Seg ([LogID],[EndTime]) INCLUDE ([Standardised]) WITH (PAD_INDEX = OFF, ONLINE = OFF) ON [PRIMARY]"
            Exec(conn, index)
            Exec(conn, index)
            Assert.Equal(-1, Exec(conn, "CREATE TABLE [dbo].[Settings2] ([Item] [nvarchar](250) NOT NULL, [Value] [nvarchar](1024) NULL, CONSTRAINT [PK_Settings2] PRIMARY KEY CLUSTERED ([Item] ASC) WITH (PAD_INDEX = OFF) ON [PRIMARY]) ON [PRIMARY]"))
            Assert.Equal(2714, Number(Sub() Exec(conn, "CREATE TABLE [dbo].[Settings2] ([Item] [nvarchar](250) NOT NULL)")))
            Assert.Equal(1913, Number(Sub() Exec(conn, "CREATE INDEX IX_Seg ON Seg (StartTime)")))
            Assert.Equal(3701, Number(Sub() Exec(conn, "DROP INDEX [IX_None] ON [dbo].[Seg]")))
            Exec(conn, "INSERT INTO Settings2 (Item, Value) VALUES ('a', '1'), ('A2', '1')")
            Assert.Equal(1505, Number(Sub() Exec(conn, "CREATE UNIQUE INDEX IX_Value ON Settings2 (Value)")))
            Assert.Equal(1801, Number(Sub() Exec(conn, "CREATE DATABASE LogDb")))
            Assert.Equal(1, CInt(Scalar(conn, "SELECT COUNT(database_id) FROM sys.databases WHERE name = 'logdb'")))
            Assert.Equal(1, Exec(conn, "UPDATE [Settings2] SET Value = @v WHERE Item = @i", "@v", "x", "@i", "A"))
        End Using
    End Sub

    <Fact>
    Public Sub ParametersRowCountsIdentityAndDates()
        Using conn = Open()
            Exec(conn, "CREATE TABLE Ev (ID BIGINT IDENTITY(1,1) PRIMARY KEY NOT NULL, LogID INT NOT NULL, Description NVARCHAR(255) NULL, StartTime DATETIME2 NULL, EndTime DATETIME2 NULL, Flag BIT NULL)")
            Dim start = New Date(2026, 3, 4, 10, 11, 12).AddTicks(1234567)
            Using cmd As New SqlCommand("INSERT INTO [Ev] ([LogID],[Description],[StartTime],[Flag]) VALUES (@LogID,@Description,@StartTime,@Flag);
                    SELECT SCOPE_IDENTITY() AS NEWID FROM [Ev]", conn)
                cmd.Parameters.AddWithValue("@LogID", 3)
                cmd.Parameters.AddWithValue("@Description", "News")
                cmd.Parameters.AddWithValue("@StartTime", start.ToString("yyyy-MM-dd HH:mmm:sss.fffffff"))
                cmd.Parameters.AddWithValue("@Flag", True)
                Assert.Equal(1D, cmd.ExecuteScalar())
                Assert.Equal(2D, cmd.ExecuteScalar())
            End Using
            Assert.Equal(0, Exec(conn, "UPDATE [Ev] SET [EndTime] = @t WHERE [ID] = @id", "@t", start.AddHours(1), "@id", 99))
            Assert.Equal(2, Exec(conn, "UPDATE [Ev] SET [EndTime] = @t WHERE [LogID] = @id", "@t", start.AddHours(1), "@id", 3))
            Using cmd As New SqlCommand("SELECT TOP 1 [ID], [StartTime], [EndTime], [Flag] FROM [Ev] WHERE [StartTime] >= @from AND [description] = 'NEWS' ORDER BY [ID] DESC", conn)
                cmd.Parameters.AddWithValue("@from", start.AddSeconds(-1))
                Using r = cmd.ExecuteReader()
                    Assert.True(r.Read())
                    Assert.Equal(2L, r("ID"))
                    Assert.Equal(start, DirectCast(r("StartTime"), DateTime))
                    ' A Date parameter travels as datetime (1/300 s).
                    Assert.Equal(New Date(2026, 3, 4, 11, 11, 12).AddTicks(1233333), DirectCast(r("EndTime"), DateTime))
                    Assert.True(CBool(r("Flag")))
                    Assert.False(r.Read())
                End Using
            End Using
            Assert.Equal(start, CDate(Scalar(conn, "SELECT MIN(StartTime) AS ST FROM Ev WHERE CONVERT(datetime2, @t) BETWEEN [StartTime] AND [EndTime]", "@t", start.AddMinutes(5).ToString("yyyy-MM-dd HH:mm:ss.fff"))))
        End Using
    End Sub

    <Fact>
    Public Sub MissingObjectsRaiseTheirNumbersAndTheConnectionStaysUsable()
        Using conn = Open()
            Assert.Equal(208, Number(Sub() Scalar(conn, "SELECT * FROM [NoSuchTable]")))
            Exec(conn, "IF NOT EXISTS(SELECT t.name FROM sys.tables t WHERE t.name = 'Cols') CREATE TABLE Cols (A INT)")
            Assert.Equal(207, Number(Sub() Scalar(conn, "SELECT [B] FROM Cols")))
            Assert.Equal(911, Number(Sub() Exec(conn, "USE NoSuchDb")))
            Assert.Equal(5, CInt(Scalar(conn, "SELECT 5")))
        End Using
        Dim ex = Assert.Throws(Of SqlException)(Sub() Call New SqlConnection(StandInServer.ConnectionString("NoSuchDb")).Open())
        Assert.Equal(4060, ex.Number)
    End Sub

    <Fact>
    Public Sub TransactionsRollBackAndCommit()
        Using conn = Open()
            Exec(conn, "CREATE TABLE Tx (ID INT IDENTITY(1,1) PRIMARY KEY, Name NVARCHAR(50))")
            Exec(conn, "INSERT INTO Tx (Name) VALUES ('kept')")
            Using t = conn.BeginTransaction()
                Using cmd As New SqlCommand("DELETE FROM Tx", conn, t)
                    Assert.Equal(1, cmd.ExecuteNonQuery())
                End Using
                t.Rollback()
            End Using
            Using t = conn.BeginTransaction(IsolationLevel.ReadCommitted)
                Using cmd As New SqlCommand("INSERT INTO Tx (Name) VALUES ('added')", conn, t)
                    cmd.ExecuteNonQuery()
                End Using
                t.Commit()
            End Using
            Assert.Equal(2, CInt(Scalar(conn, "SELECT COUNT(*) FROM Tx")))
        End Using
    End Sub

    <Fact>
    Public Sub PooledConnectionIsResetToItsDatabase()
        Using conn = Open()
            Exec(conn, "USE master")
            Assert.Equal("master", conn.Database)
        End Using
        Using conn = Open()
            Assert.Equal("LogDb", CStr(Scalar(conn, "SELECT name FROM sys.databases WHERE database_id = DB_ID()")))
        End Using
    End Sub

    <Fact>
    Public Sub NamedInstanceIsFoundThroughTheBrowser()
        Dim cs As New SqlConnectionStringBuilder(mConnection) With {.DataSource = "localhost\SQLEXPRESS"}
        Using conn As New SqlConnection(cs.ToString())
            conn.Open()
            Assert.Equal(1, CInt(Scalar(conn, "SELECT 1")))
        End Using
    End Sub

    <Fact>
    Public Sub QueriesOfThePlaybackProgram()
        Using conn = Open()
            Exec(conn, "CREATE TABLE L (ID INT IDENTITY(1,1) PRIMARY KEY, Name NVARCHAR(50) NULL);
                CREATE TABLE LS (LogID INT NOT NULL, Name NVARCHAR(255) NOT NULL, Value NVARCHAR(255) NULL);
                CREATE TABLE S (ID INT IDENTITY(1,1) PRIMARY KEY, LogID INT, StartTime DATETIME2 NOT NULL, EndTime DATETIME2 NOT NULL);
                INSERT INTO L (Name) VALUES ('b log'), ('A log');
                INSERT INTO LS (LogID, Name, Value) VALUES (1, 'General.Description', 'Studio B');")
            ' ORDER BY binds [Name] to the select list although both tables have a Name column.
            Using cmd As New SqlCommand("SELECT [L].[ID], [L].[Name], ISNULL([Value],'') AS Description FROM [L] LEFT JOIN [LS] ON [L].[ID] = [LS].[LogID] AND [LS].[Name] = 'General.Description' ORDER BY [Name]", conn)
                Dim table As New DataTable()
                Using r = cmd.ExecuteReader()
                    table.Load(r)
                End Using
                Assert.Equal({"A log", "b log"}, table.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Name"))).ToArray())
                Assert.Equal("Studio B", table.Rows(1)("Description"))
            End Using
            ' Monday 2026-03-02 and Tuesday 2026-03-03.
            Exec(conn, "INSERT INTO S (LogID, StartTime, EndTime) VALUES (1, @a, @b), (1, @c, @d)", "@a", New Date(2026, 3, 2, 23, 0, 0), "@b", New Date(2026, 3, 2, 23, 30, 0), "@c", New Date(2026, 3, 3, 8, 0, 0), "@d", New Date(2026, 3, 3, 9, 0, 0))
            Using cmd As New SqlCommand("DECLARE @v int; SET @v = @@datefirst; SET datefirst 1;
                SELECT DATEADD(DAY, 0, DATEDIFF(DAY, 0, [StartTime])) AS D, DATEPART(dw, MIN([StartTime])) AS W, COUNT(*) AS N FROM S
                WHERE CAST([StartTime] AS TIME) < CAST(@t AS TIME) AND DATEPART(dw, [StartTime]) IN (1, 2)
                GROUP BY DATEADD(DAY, 0, DATEDIFF(DAY, 0, [StartTime])) ORDER BY D;
                SET datefirst @v; SELECT @@datefirst", conn)
                cmd.Parameters.AddWithValue("@t", "23:59:00")
                Using r = cmd.ExecuteReader()
                    Assert.True(r.Read())
                    Assert.Equal(New Date(2026, 3, 2), r.GetDateTime(0))
                    Assert.Equal(1, r.GetInt32(1))
                    Assert.True(r.Read())
                    Assert.Equal(2, r("W"))
                    Assert.False(r.Read())
                    Assert.True(r.NextResult())
                    Assert.True(r.Read())
                    Assert.Equal(7, r.GetInt32(0))
                End Using
            End Using
            Assert.Equal("A log", Scalar(conn, "SELECT TOP 1 COALESCE([LS].[Value], [L].[Name], 'none') FROM [LS] RIGHT JOIN [L] ON [L].[ID] = [LS].[LogID] WHERE [L].[Name] LIKE @n", "@n", "%A L%"))
        End Using
    End Sub
End Class
