' Stands in for Microsoft SQL Server on this machine: one session's T-SQL, parsed with ScriptDom,
' run statement by statement (IF/ELSE, BEGIN/END, DECLARE, SET and USE here; the rest translated
' to SQLite by SqliteTranslator). Each database is one SQLite file in the data folder; the server
' catalogue (databases, logins) lives in master.sqlite.
Imports System.Globalization

''' <summary>An error as SQL Server numbers it.</summary>
Public Class TSqlException
    Inherits Exception
    Public ReadOnly Number As Integer, Severity As Integer

    Public Sub New(number As Integer, message As String, Optional severity As Integer = 16)
        MyBase.New(message)
        Me.Number = number
        Me.Severity = severity
    End Sub
End Class

Public Class TSqlSession
    Private ReadOnly mData As String
    Private mConn As SqliteConnection
    Private mLoginDatabase As String
    Private mDateFirst As Integer = 7
    Private ReadOnly mVars As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Private mParams As Dictionary(Of String, Object)
    Private mLastIdentity As Object
    Private mRowCount As Long
    Private mTransaction As Long
    Private mDatabaseId As Long
    Private Shared sNextTransaction As Long
    Private Shared ReadOnly sCatalogueLock As New Object
    ' SQLSTANDIN_TRACE=1 writes each SQLite statement to standard error.
    Private Shared ReadOnly sTrace As Boolean = Environment.GetEnvironmentVariable("SQLSTANDIN_TRACE") = "1"
    Public Property Database As String
    Public Shared ReadOnly NotSupplied As New Object

    Public Sub New(dataFolder As String)
        mData = dataFolder
    End Sub

    Private Shared Function FileOf(data As String, name As String) As String
        Return Path.Combine(data, name.ToLowerInvariant() & ".sqlite")
    End Function

    Private Shared Function OpenFile(file As String) As SqliteConnection
        Dim c As New SqliteConnection("Data Source=" & file & ";Version=3;Default Timeout=10")
        c.Open()
        Using cmd = c.CreateCommand()
            cmd.CommandText = "PRAGMA busy_timeout=10000"
            cmd.ExecuteNonQuery()
        End Using
        Return c
    End Function

    Private Shared Sub Run(c As SqliteConnection, sql As String)
        Using cmd = c.CreateCommand()
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Makes master.sqlite with the database list and the logins.</summary>
    Public Shared Sub PrepareMaster(data As String)
        SqliteFunctions.Register()
        SyncLock sCatalogueLock
            Using c = OpenFile(FileOf(data, "master"))
                Run(c, "CREATE TABLE IF NOT EXISTS databases (name NVARCHAR(128) COLLATE NOCASE PRIMARY KEY, database_id INT, is_broker_enabled BIT DEFAULT 0, is_read_committed_snapshot_on BIT DEFAULT 0, is_auto_close_on BIT DEFAULT 0);
                        CREATE TABLE IF NOT EXISTS logins (name NVARCHAR(128) COLLATE NOCASE PRIMARY KEY, sid NVARCHAR(128), type NCHAR(1), password NVARCHAR(128));
                        INSERT OR IGNORE INTO databases (name, database_id) VALUES ('master', 1);
                        INSERT OR IGNORE INTO logins (name, sid, type) VALUES ('sa', 'sa', 'S');")
            End Using
        End SyncLock
    End Sub

    Private Function DatabaseName(name As String) As String
        Using c = OpenFile(FileOf(mData, "master")), cmd = c.CreateCommand()
            cmd.CommandText = "SELECT name FROM databases WHERE name = @n"
            cmd.Parameters.AddWithValue("@n", name)
            Return TryCast(cmd.ExecuteScalar(), String)
        End Using
    End Function

    Private Function DatabaseId(name As String) As Long
        Using c = OpenFile(FileOf(mData, "master")), cmd = c.CreateCommand()
            cmd.CommandText = "SELECT database_id FROM databases WHERE name = @n"
            cmd.Parameters.AddWithValue("@n", name)
            Return CLng(cmd.ExecuteScalar())
        End Using
    End Function

    ''' <summary>Opens the login's database; 4060 and 18456 when it does not exist. Passwords are not checked.</summary>
    Public Function Login(user As String, database As String, w As TokenWriter) As Boolean
        If String.IsNullOrEmpty(database) Then database = "master"
        Dim name = DatabaseName(database)
        If name Is Nothing Then
            w.ErrorToken(4060, 11, $"Cannot open database ""{database}"" requested by the login. The login failed.")
            w.ErrorToken(18456, 14, $"Login failed for user '{user}'.")
            Return False
        End If
        mLoginDatabase = name
        SwitchTo(name, w)
        w.EnvChange(2, "us_english", "")
        w.Info(5703, "Changed language setting to us_english.")
        Return True
    End Function

    Private Sub SwitchTo(name As String, w As TokenWriter)
        Dim old = If(Database, "")
        mConn?.Dispose()
        mConn = OpenFile(FileOf(mData, name))
        Database = name
        Dim m = "main"
        If Not name.Equals("master", StringComparison.OrdinalIgnoreCase) Then
            Run(mConn, $"ATTACH DATABASE '{FileOf(mData, "master").Replace("'", "''")}' AS master")
            m = "master"
        End If
        mDatabaseId = DatabaseId(name)
        Run(mConn, $"CREATE TABLE IF NOT EXISTS main.__types (tbl NVARCHAR(128) COLLATE NOCASE, col NVARCHAR(128) COLLATE NOCASE, type NVARCHAR(128));
            CREATE TEMP VIEW sys_tables AS SELECT name COLLATE NOCASE AS name, rowid AS object_id, 'U' AS type, 'USER_TABLE' AS type_desc, 1 AS schema_id FROM main.sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite%' AND name NOT LIKE '\_\_%' ESCAPE '\';
            CREATE TEMP VIEW sys_columns AS SELECT t.object_id AS object_id, c.name COLLATE NOCASE AS name, c.cid + 1 AS column_id, c.""notnull"" = 0 AS is_nullable FROM sys_tables t, pragma_table_info(t.name, 'main') c;
            CREATE TEMP VIEW sys_indexes AS SELECT i.name COLLATE NOCASE AS name, t.object_id AS object_id FROM main.sqlite_master i JOIN sys_tables t ON i.tbl_name = t.name WHERE i.type = 'index' AND i.name NOT LIKE 'sqlite%';
            CREATE TEMP VIEW sys_databases AS SELECT name, database_id, is_broker_enabled, is_read_committed_snapshot_on, is_auto_close_on FROM {m}.databases;
            CREATE TEMP VIEW sys_sysdatabases AS SELECT name, database_id AS dbid FROM {m}.databases;
            CREATE TEMP VIEW sys_server_principals AS SELECT name, sid, type FROM {m}.logins;
            CREATE TEMP VIEW sys_syslogins AS SELECT name, name AS loginname, sid FROM {m}.logins;
            CREATE TEMP VIEW sys_database_principals AS SELECT 'dbo' AS name, 'sa' AS sid, 'S' AS type UNION ALL SELECT name, sid, type FROM {m}.logins WHERE name <> 'sa';")
        If w IsNot Nothing AndAlso Not old.Equals(name) Then
            w.EnvChange(1, name, old)
            w.Info(5701, $"Changed database context to '{name}'.")
        End If
    End Sub

    Public Sub Close()
        mConn?.Dispose()
    End Sub

    ''' <summary>The pooled-connection reset: login database back, transaction rolled back, options and variables cleared.</summary>
    Public Sub Reset()
        If mTransaction <> 0 Then
            Try
                Run(mConn, "ROLLBACK")
            Catch ex As SqliteException
            End Try
            mTransaction = 0
        End If
        mDateFirst = 7
        mVars.Clear()
        mLastIdentity = Nothing
        If Not Database.Equals(mLoginDatabase) Then SwitchTo(mLoginDatabase, Nothing)
    End Sub

    Public Sub BeginTransaction(w As TokenWriter)
        If mTransaction = 0 Then
            Run(mConn, "BEGIN")
            mTransaction = Threading.Interlocked.Increment(sNextTransaction)
            w.TransactionChange(8, mTransaction)
        End If
    End Sub

    Public Sub CommitTransaction(w As TokenWriter)
        If mTransaction = 0 Then
            w.ErrorToken(3902, 16, "The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.")
            Return
        End If
        Run(mConn, "COMMIT")
        w.TransactionChange(9, mTransaction)
        mTransaction = 0
    End Sub

    Public Sub RollbackTransaction(w As TokenWriter)
        If mTransaction = 0 Then
            w.ErrorToken(3903, 16, "The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION.")
            Return
        End If
        Run(mConn, "ROLLBACK")
        w.TransactionChange(10, mTransaction)
        mTransaction = 0
    End Sub

    ''' <summary>Runs a batch. A compile-type error (syntax, missing object or column) ends it; other errors end the statement.</summary>
    Public Sub ExecuteBatch(sql As String, params As Dictionary(Of String, Object), w As TokenWriter)
        mParams = params
        Dim errors As IList(Of ParseError) = Nothing
        Dim script = TryCast(New TSql160Parser(True).Parse(New StringReader(sql), errors), TSqlScript)
        If errors.Count > 0 Then
            w.ErrorToken(102, 15, $"Incorrect syntax near '{errors(0).Message}'.")
            w.Done(&H3, 0)
            Return
        End If
        For Each batch In script.Batches
            For Each statement In batch.Statements
                If Not Execute(statement, w) Then Return
            Next
        Next
    End Sub

    Private Function Execute(statement As TSqlStatement, w As TokenWriter) As Boolean
        Try
            ExecuteStatement(statement, w)
            Return True
        Catch ex As TSqlException
            Return Failed(ex, w)
        Catch ex As SqliteException
            Return Failed(MapError(ex, statement), w)
        End Try
    End Function

    Private Function Failed(ex As TSqlException, w As TokenWriter) As Boolean
        w.ErrorToken(ex.Number, ex.Severity, ex.Message)
        w.Done(&H3, 0)
        Select Case ex.Number
            Case 102, 207, 208, 911, 2812 : Return False
            Case Else : Return True
        End Select
    End Function

    Private Function MapError(ex As SqliteException, statement As TSqlStatement) As TSqlException
        Dim m = ex.Message
        Dim tail = Function(prefix As String) m.Substring(m.IndexOf(prefix, StringComparison.OrdinalIgnoreCase) + prefix.Length).Trim().Split({ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.None)(0)
        If m.Contains("no such table") Then Return New TSqlException(208, $"Invalid object name '{tail("no such table:")}'.")
        If m.Contains("no such column") Then Return New TSqlException(207, $"Invalid column name '{tail("no such column:").Split("."c).Last()}'.")
        If m.Contains("already exists") AndAlso m.Contains("index") Then Return New TSqlException(1913, $"The operation failed because an index or statistics with that name already exists. {m}")
        If m.Contains("already exists") Then Return New TSqlException(2714, $"There is already an object named in the database. {m}")
        If m.Contains("UNIQUE constraint") AndAlso TypeOf statement Is CreateIndexStatement Then Return New TSqlException(1505, $"The CREATE UNIQUE INDEX statement terminated because a duplicate key was found. {m}")
        If m.Contains("UNIQUE constraint") Then Return New TSqlException(2627, $"Violation of PRIMARY KEY or UNIQUE constraint. {m}", 14)
        If m.Contains("NOT NULL constraint") Then Return New TSqlException(515, $"Cannot insert the value NULL into column. {m}")
        If m.Contains("locked") OrElse m.Contains("busy") Then Return New TSqlException(1205, "Transaction was deadlocked on lock resources with another process and has been chosen as the deadlock victim. Rerun the transaction.", 13)
        If m.Contains("syntax error") Then Return New TSqlException(102, $"Incorrect syntax. {m}", 15)
        Return New TSqlException(50000, m)
    End Function

    Private Sub ExecuteStatement(s As TSqlStatement, w As TokenWriter)
        Select Case True
            Case TypeOf s Is BeginEndBlockStatement
                For Each inner In DirectCast(s, BeginEndBlockStatement).StatementList.Statements
                    ExecuteStatement(inner, w)
                Next
            Case TypeOf s Is IfStatement
                Dim i = DirectCast(s, IfStatement)
                Dim t = Translator(i.Predicate)
                If CLng(Scalar("CASE WHEN " & t.Render(i.Predicate) & " THEN 1 ELSE 0 END", t)) = 1 Then
                    ExecuteStatement(i.ThenStatement, w)
                ElseIf i.ElseStatement IsNot Nothing Then
                    ExecuteStatement(i.ElseStatement, w)
                End If
            Case TypeOf s Is UseStatement
                Dim name = DatabaseName(DirectCast(s, UseStatement).DatabaseName.Value)
                If name Is Nothing Then Throw New TSqlException(911, $"Database '{DirectCast(s, UseStatement).DatabaseName.Value}' does not exist. Make sure that the name is entered correctly.")
                If mTransaction <> 0 Then Throw New TSqlException(50000, "USE inside a transaction is not supported by this stand-in.")
                SwitchTo(name, w)
            Case TypeOf s Is DeclareVariableStatement
                For Each d In DirectCast(s, DeclareVariableStatement).Declarations
                    mVars(d.VariableName.Value) = If(d.Value Is Nothing, Nothing, ScalarOf(d.Value))
                Next
            Case TypeOf s Is SetVariableStatement
                Dim v = DirectCast(s, SetVariableStatement)
                mVars(v.Variable.Name) = ScalarOf(v.Expression)
            Case TypeOf s Is SetCommandStatement
                For Each c In DirectCast(s, SetCommandStatement).Commands.OfType(Of GeneralSetCommand)()
                    If c.CommandType = GeneralSetCommandType.DateFirst Then mDateFirst = CInt(ScalarOf(c.Parameter))
                Next
            Case TypeOf s Is BeginTransactionStatement : BeginTransaction(w)
            Case TypeOf s Is CommitTransactionStatement : CommitTransaction(w)
            Case TypeOf s Is RollbackTransactionStatement : RollbackTransaction(w)
            Case TypeOf s Is CreateDatabaseStatement : CreateDatabase(DirectCast(s, CreateDatabaseStatement).DatabaseName.Value)
            Case TypeOf s Is DropDatabaseStatement : DropDatabases(DirectCast(s, DropDatabaseStatement))
            Case TypeOf s Is CreateTableStatement : CreateTable(DirectCast(s, CreateTableStatement))
            Case TypeOf s Is AlterTableAlterColumnStatement
                Dim a = DirectCast(s, AlterTableAlterColumnStatement)
                Dim table = TableName(a.SchemaObjectName)
                If ColumnType(table, a.ColumnIdentifier.Value) Is Nothing Then Throw New TSqlException(4924, $"ALTER TABLE ALTER COLUMN failed because column '{a.ColumnIdentifier.Value}' does not exist in table '{table}'.")
            Case TypeOf s Is AlterTableAddTableElementStatement : AddColumns(DirectCast(s, AlterTableAddTableElementStatement))
            Case TypeOf s Is CreateIndexStatement : CreateIndex(DirectCast(s, CreateIndexStatement))
            Case TypeOf s Is DropIndexStatement : DropIndexes(DirectCast(s, DropIndexStatement))
            Case TypeOf s Is DropTableStatement
                For Each o In DirectCast(s, DropTableStatement).Objects
                    Dim table = TableName(o)
                    If Not TableExists(table) Then Throw New TSqlException(3701, $"Cannot drop the table '{table}', because it does not exist or you do not have permission.", 11)
                    Run(mConn, $"DROP TABLE [{table}]; DELETE FROM __types WHERE tbl = '{table.Replace("'", "''")}'")
                Next
            Case TypeOf s Is CreateLoginStatement
                Dim l = DirectCast(s, CreateLoginStatement)
                Using cmd = mConn.CreateCommand()
                    cmd.CommandText = $"INSERT OR IGNORE INTO {MasterSchema()}.logins (name, sid, type) VALUES (@n, @n, @t)"
                    cmd.Parameters.AddWithValue("@n", l.Name.Value)
                    cmd.Parameters.AddWithValue("@t", If(TypeOf l.Source Is WindowsCreateLoginSource, "U", "S"))
                    cmd.ExecuteNonQuery()
                End Using
            Case TypeOf s Is AlterDatabaseSetStatement : SetDatabaseOptions(DirectCast(s, AlterDatabaseSetStatement))
            Case TypeOf s Is ExecuteStatement
                Dim e = DirectCast(s, ExecuteStatement)
                Dim proc = TryCast(e.ExecuteSpecification.ExecutableEntity, ExecutableProcedureReference)
                Dim name = proc?.ProcedureReference?.ProcedureReference?.Name?.BaseIdentifier?.Value
                If Not {"sp_addsrvrolemember", "sp_addrolemember"}.Contains(name, StringComparer.OrdinalIgnoreCase) Then
                    Throw New TSqlException(2812, $"Could not find stored procedure '{name}'.")
                End If
            Case TypeOf s Is CreateUserStatement, TypeOf s Is AlterRoleStatement, TypeOf s Is AlterServerRoleStatement,
                 TypeOf s Is AlterAuthorizationStatement, TypeOf s Is PredicateSetStatement, TypeOf s Is SetTransactionIsolationLevelStatement,
                 TypeOf s Is PrintStatement, TypeOf s Is GrantStatement, TypeOf s Is SetRowCountStatement
                ' Security and session options are accepted and not enforced.
            Case TypeOf s Is SelectStatement AndAlso DirectCast(s, SelectStatement).QueryExpression.GetType() Is GetType(QuerySpecification) AndAlso
                 DirectCast(DirectCast(s, SelectStatement).QueryExpression, QuerySpecification).SelectElements.OfType(Of SelectSetVariable)().Any()
                For Each e In DirectCast(DirectCast(s, SelectStatement).QueryExpression, QuerySpecification).SelectElements.OfType(Of SelectSetVariable)()
                    mVars(e.Variable.Name) = ScalarOf(e.Expression)
                Next
            Case TypeOf s Is SelectStatement : Query(DirectCast(s, SelectStatement), w)
            Case Else : NonQuery(s, w)
        End Select
    End Sub

    Private Function MasterSchema() As String
        Return If(Database.Equals("master", StringComparison.OrdinalIgnoreCase), "main", "master")
    End Function

    Private Function Translator(fragment As TSqlFragment) As SqliteTranslator
        Return New SqliteTranslator(fragment, Me)
    End Function

    Private Function NewCommand(sql As String, used As IEnumerable(Of String)) As SqliteCommand
        Dim cmd = mConn.CreateCommand()
        cmd.CommandText = sql
        If sTrace Then Console.Error.WriteLine("[" & Database & "] " & sql)
        For Each name In used.Distinct(StringComparer.OrdinalIgnoreCase)
            Dim value As Object = Nothing
            If mParams Is Nothing OrElse Not mParams.TryGetValue(name, value) Then
                If Not mVars.TryGetValue(name, value) Then Throw New TSqlException(137, $"Must declare the scalar variable ""{name}"".", 15)
            End If
            If value Is NotSupplied Then Throw New TSqlException(8178, $"The parameterized query expects the parameter '{name}', which was not supplied.")
            cmd.Parameters.AddWithValue(name, SqliteFunctions.ToSqlite(value))
        Next
        Return cmd
    End Function

    Private Function Scalar(sql As String, t As SqliteTranslator) As Object
        Using cmd = NewCommand("SELECT " & sql, t.UsedVariables)
            Dim v = cmd.ExecuteScalar()
            Return If(IsDBNull(v), Nothing, v)
        End Using
    End Function

    Private Function ScalarOf(e As ScalarExpression) As Object
        Dim t = Translator(e)
        Return Scalar(t.Render(e), t)
    End Function

    Private Sub NonQuery(s As TSqlStatement, w As TokenWriter)
        Dim t = Translator(s)
        Dim sql = t.Render(s)
        Using cmd = NewCommand(sql, t.UsedVariables)
            mRowCount = cmd.ExecuteNonQuery()
        End Using
        If TypeOf s Is InsertStatement AndAlso mRowCount > 0 Then
            Using cmd = NewCommand("SELECT last_insert_rowid()", {})
                mLastIdentity = cmd.ExecuteScalar()
            End Using
        End If
        w.Done(If(TypeOf s Is InsertStatement OrElse TypeOf s Is UpdateStatement OrElse TypeOf s Is DeleteStatement, &H11, 1), mRowCount)
    End Sub

    Private Sub Query(s As SelectStatement, w As TokenWriter)
        Dim t = Translator(s)
        Dim sql = t.Render(s)
        Dim rows As New List(Of Object())
        Dim names As New List(Of String), declared As New List(Of String)
        Using cmd = NewCommand(sql, t.UsedVariables), reader = cmd.ExecuteReader()
            For i = 0 To reader.FieldCount - 1
                names.Add(reader.GetName(i))
                declared.Add(reader.GetDataTypeName(i))
            Next
            While reader.Read()
                Dim row(reader.FieldCount - 1) As Object
                For i = 0 To row.Length - 1
                    row(i) = If(reader.IsDBNull(i), Nothing, reader.GetValue(i))
                Next
                rows.Add(row)
            End While
        End Using
        mRowCount = rows.Count
        Dim hints = t.ResultHints(s, names.Count)
        Dim columns As New List(Of ResultColumn)
        For i = 0 To names.Count - 1
            Dim type = If(hints(i).Type, SqliteFunctions.TSqlTypeOf(declared(i)))
            If type Is Nothing Then
                Dim sample = rows.Select(Function(r) r(i)).FirstOrDefault(Function(v) v IsNot Nothing)
                type = If(TypeOf sample Is Long AndAlso (CLng(sample) > Integer.MaxValue OrElse CLng(sample) < Integer.MinValue), "bigint",
                       If(TypeOf sample Is Long OrElse TypeOf sample Is Integer, "int", If(TypeOf sample Is Double, "float", If(TypeOf sample Is Byte(), "varbinary", "nvarchar"))))
            End If
            columns.Add(New ResultColumn(If(hints(i).Name, names(i)), type))
        Next
        ResultColumn.Write(w, columns, rows)
        w.Done(&H11, rows.Count, &HC1)
    End Sub

    ' ---- catalogue helpers used by the translator ----

    Friend ReadOnly Property DateFirst As Integer
        Get
            Return mDateFirst
        End Get
    End Property

    Friend ReadOnly Property LastIdentity As Object
        Get
            Return mLastIdentity
        End Get
    End Property

    Friend Function VariableValue(name As String) As Object
        Dim value As Object = Nothing
        If mParams Is Nothing OrElse Not mParams.TryGetValue(name, value) Then mVars.TryGetValue(name, value)
        Return value
    End Function

    Friend ReadOnly Property CurrentDatabaseId As Long
        Get
            Return mDatabaseId
        End Get
    End Property

    Friend ReadOnly Property RowCount As Long
        Get
            Return mRowCount
        End Get
    End Property

    Friend ReadOnly Property InTransaction As Boolean
        Get
            Return mTransaction <> 0
        End Get
    End Property

    ''' <summary>A table's name in the current database (schema and a current-database prefix dropped).</summary>
    Friend Function TableName(o As SchemaObjectName) As String
        Return o.BaseIdentifier.Value
    End Function

    ''' <summary>The SQLite name for a table reference: sys.* and master.dbo.sys* go to the catalogue views, other databases are attached.</summary>
    Friend Function MapTable(o As SchemaObjectName) As String
        Dim db = o.DatabaseIdentifier?.Value, schema = o.SchemaIdentifier?.Value, base = o.BaseIdentifier.Value
        If String.Equals(schema, "sys", StringComparison.OrdinalIgnoreCase) OrElse
           ({"sysdatabases", "syslogins"}.Contains(base.ToLowerInvariant()) AndAlso (db Is Nothing OrElse db.Equals("master", StringComparison.OrdinalIgnoreCase))) Then
            Return "sys_" & base.ToLowerInvariant()
        End If
        If db Is Nothing OrElse db.Equals(Database, StringComparison.OrdinalIgnoreCase) Then Return "[" & base & "]"
        Dim name = DatabaseName(db)
        If name Is Nothing Then Throw New TSqlException(208, $"Invalid object name '{db}.{schema}.{base}'.")
        Dim attached = If(name.Equals("master", StringComparison.OrdinalIgnoreCase), "master", "db_" & name.ToLowerInvariant())
        Using cmd = NewCommand("SELECT COUNT(*) FROM pragma_database_list WHERE name = @a", {})
            cmd.Parameters.AddWithValue("@a", attached)
            If CLng(cmd.ExecuteScalar()) = 0 Then Run(mConn, $"ATTACH DATABASE '{FileOf(mData, name).Replace("'", "''")}' AS [{attached}]")
        End Using
        Return $"[{attached}].[{base}]"
    End Function

    Friend Function TableExists(table As String) As Boolean
        Using cmd = NewCommand("SELECT COUNT(*) FROM main.sqlite_master WHERE type IN ('table', 'view') AND name = @t COLLATE NOCASE", {})
            cmd.Parameters.AddWithValue("@t", table)
            Return CLng(cmd.ExecuteScalar()) > 0
        End Using
    End Function

    ''' <summary>The T-SQL type a column was created with (from the declared type, or __types for identity columns); Nothing when there is no such column.</summary>
    Friend Function ColumnType(table As String, column As String) As String
        Dim sqliteTable = table
        If Not table.StartsWith("[") AndAlso Not table.StartsWith("sys_") Then sqliteTable = "[" & table & "]"
        Dim schema = "main"
        If sqliteTable.Contains("].[") Then
            schema = sqliteTable.Substring(1, sqliteTable.IndexOf("]") - 1)
            sqliteTable = sqliteTable.Substring(sqliteTable.IndexOf("].[") + 2)
        ElseIf sqliteTable.StartsWith("sys_") Then
            schema = "temp"
        End If
        Using cmd = NewCommand($"SELECT type FROM pragma_table_info(@t, @s) WHERE name = @c COLLATE NOCASE", {})
            cmd.Parameters.AddWithValue("@t", sqliteTable.Trim("["c, "]"c))
            cmd.Parameters.AddWithValue("@s", schema)
            cmd.Parameters.AddWithValue("@c", column)
            Dim type = TryCast(cmd.ExecuteScalar(), String)
            If type Is Nothing OrElse Not type.Equals("INTEGER", StringComparison.OrdinalIgnoreCase) OrElse schema <> "main" Then Return type
        End Using
        Using cmd = NewCommand("SELECT type FROM main.__types WHERE tbl = @t AND col = @c", {})
            cmd.Parameters.AddWithValue("@t", sqliteTable.Trim("["c, "]"c))
            cmd.Parameters.AddWithValue("@c", column)
            Return If(TryCast(cmd.ExecuteScalar(), String), "int")
        End Using
    End Function

    ' ---- DDL ----

    Private Sub CreateDatabase(name As String)
        SyncLock sCatalogueLock
            If DatabaseName(name) IsNot Nothing Then Throw New TSqlException(1801, $"Database '{name}' already exists. Choose a different database name.")
            Using c = OpenFile(FileOf(mData, "master")), cmd = c.CreateCommand()
                cmd.CommandText = "INSERT INTO databases (name, database_id) VALUES (@n, (SELECT MAX(database_id) + 1 FROM databases))"
                cmd.Parameters.AddWithValue("@n", name)
                cmd.ExecuteNonQuery()
            End Using
            If File.Exists(FileOf(mData, name)) Then File.Delete(FileOf(mData, name))
        End SyncLock
    End Sub

    Private Sub DropDatabases(s As DropDatabaseStatement)
        For Each d In s.Databases
            Dim name = DatabaseName(d.Value)
            If name Is Nothing Then Throw New TSqlException(3701, $"Cannot drop the database '{d.Value}', because it does not exist or you do not have permission.", 11)
            If name.Equals(Database, StringComparison.OrdinalIgnoreCase) Then Throw New TSqlException(3702, $"Cannot drop database ""{name}"" because it is currently in use.")
            Using c = OpenFile(FileOf(mData, "master")), cmd = c.CreateCommand()
                cmd.CommandText = "DELETE FROM databases WHERE name = @n"
                cmd.Parameters.AddWithValue("@n", name)
                cmd.ExecuteNonQuery()
            End Using
            Try
                File.Delete(FileOf(mData, name))
            Catch ex As IOException
            End Try
        Next
    End Sub

    Private Sub SetDatabaseOptions(s As AlterDatabaseSetStatement)
        Dim name = If(s.UseCurrent, Database, s.DatabaseName.Value)
        For Each o In s.Options
            Dim column As String = Nothing, value = 1
            Select Case o.OptionKind
                Case DatabaseOptionKind.ReadCommittedSnapshot : column = "is_read_committed_snapshot_on"
                Case DatabaseOptionKind.AutoClose : column = "is_auto_close_on"
                Case DatabaseOptionKind.EnableBroker, DatabaseOptionKind.NewBroker : column = "is_broker_enabled"
                Case DatabaseOptionKind.DisableBroker : column = "is_broker_enabled" : value = 0
            End Select
            Dim onOff = TryCast(o, OnOffDatabaseOption)
            If onOff IsNot Nothing Then value = If(onOff.OptionState = OptionState.On, 1, 0)
            If column Is Nothing Then Continue For
            Using cmd = NewCommand($"UPDATE {MasterSchema()}.databases SET {column} = {value} WHERE name = @n", {})
                cmd.Parameters.AddWithValue("@n", name)
                cmd.ExecuteNonQuery()
            End Using
        Next
    End Sub

    Private Function ColumnSql(c As ColumnDefinition, tableName As String, adding As Boolean) As String
        Dim type = SqliteFunctions.TypeText(c.DataType)
        Dim isKey = c.Constraints.OfType(Of UniqueConstraintDefinition)().Any(Function(u) u.IsPrimaryKey)
        Dim sb As New StringBuilder("[" & c.ColumnIdentifier.Value & "] ")
        If c.IdentityOptions IsNot Nothing AndAlso isKey AndAlso Not adding Then
            sb.Append("INTEGER PRIMARY KEY AUTOINCREMENT")
            Run(mConn, $"INSERT INTO __types (tbl, col, type) VALUES ('{tableName.Replace("'", "''")}', '{c.ColumnIdentifier.Value.Replace("'", "''")}', '{type.Replace("'", "''")}')")
            Return sb.ToString()
        End If
        sb.Append(type)
        If SqliteFunctions.IsText(type) Then sb.Append(" COLLATE NOCASE")
        Dim notNull = c.Constraints.OfType(Of NullableConstraintDefinition)().Any(Function(n) Not n.Nullable)
        If c.DefaultConstraint IsNot Nothing Then
            sb.Append(" DEFAULT (" & Translator(c.DefaultConstraint.Expression).Render(c.DefaultConstraint.Expression) & ")")
        ElseIf adding Then
            notNull = False
        End If
        If notNull Then sb.Append(" NOT NULL")
        If isKey AndAlso Not adding Then sb.Append(" PRIMARY KEY")
        Return sb.ToString()
    End Function

    Private Sub CreateTable(s As CreateTableStatement)
        Dim table = TableName(s.SchemaObjectName)
        If TableExists(table) Then Throw New TSqlException(2714, $"There is already an object named '{table}' in the database.")
        Dim parts As New List(Of String)
        For Each c In s.Definition.ColumnDefinitions
            parts.Add(ColumnSql(c, table, False))
        Next
        For Each k In s.Definition.TableConstraints.OfType(Of UniqueConstraintDefinition)()
            parts.Add(If(k.IsPrimaryKey, "PRIMARY KEY (", "UNIQUE (") & String.Join(", ", k.Columns.Select(Function(col) "[" & col.Column.MultiPartIdentifier.Identifiers.Last().Value & "]")) & ")")
        Next
        Run(mConn, $"CREATE TABLE [{table}] ({String.Join(", ", parts)})")
    End Sub

    Private Sub AddColumns(s As AlterTableAddTableElementStatement)
        Dim table = TableName(s.SchemaObjectName)
        If Not TableExists(table) Then Throw New TSqlException(208, $"Invalid object name '{table}'.")
        For Each c In s.Definition.ColumnDefinitions
            If ColumnType(table, c.ColumnIdentifier.Value) IsNot Nothing Then Throw New TSqlException(2705, $"Column names in each table must be unique. Column name '{c.ColumnIdentifier.Value}' in table '{table}' is specified more than once.")
            Run(mConn, $"ALTER TABLE [{table}] ADD COLUMN {ColumnSql(c, table, True)}")
        Next
    End Sub

    Private Function IndexExists(name As String) As Boolean
        Using cmd = NewCommand("SELECT COUNT(*) FROM main.sqlite_master WHERE type = 'index' AND name = @n COLLATE NOCASE", {})
            cmd.Parameters.AddWithValue("@n", name)
            Return CLng(cmd.ExecuteScalar()) > 0
        End Using
    End Function

    Private Sub CreateIndex(s As CreateIndexStatement)
        Dim table = TableName(s.OnName)
        If IndexExists(s.Name.Value) Then Throw New TSqlException(1913, $"The operation failed because an index or statistics with name '{s.Name.Value}' already exists on table '{table}'.")
        If Not TableExists(table) Then Throw New TSqlException(1088, $"Cannot find the object ""{table}"" because it does not exist or you do not have permissions.")
        Dim cols = s.Columns.Select(Function(c) "[" & c.Column.MultiPartIdentifier.Identifiers.Last().Value & "]" & If(c.SortOrder = SortOrder.Descending, " DESC", ""))
        Run(mConn, $"CREATE {If(s.Unique, "UNIQUE ", "")}INDEX [{s.Name.Value}] ON [{table}] ({String.Join(", ", cols)})")
    End Sub

    Private Sub DropIndexes(s As DropIndexStatement)
        For Each clause In s.DropIndexClauses
            Dim name As String
            If TypeOf clause Is DropIndexClause Then
                name = DirectCast(clause, DropIndexClause).Index.Value
            Else
                name = DirectCast(clause, BackwardsCompatibleDropIndexClause).Index.ChildIdentifier.Value
            End If
            If Not IndexExists(name) Then Throw New TSqlException(3701, $"Cannot drop the index '{name}', because it does not exist or you do not have permission.", 11)
            Run(mConn, $"DROP INDEX [{name}]")
        Next
    End Sub
End Class
