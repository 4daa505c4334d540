' Collects SQL Server helpers: column readers that tolerate nulls, a name/value settings store,
' schema bootstrapping, retry wrappers for deadlocks, and discovery of local instances. Settings
' live in a two-column table keyed by Item. The readers fall back to a caller default whenever a
' row, value or conversion is missing. The writers delete the row when the value equals its
' default, so a missing row and a default value read back the same way. ValidateDatabase creates
' the DescriptionV5 and SettingsV5 tables that the write, version and last-accessed methods
' assume, so it must run first on a connection. Most methods trace through
' EnterMethod/ExitMethod/Append and report failures through ReportError, which receives a
' silentMode flag.
Imports System.ComponentModel
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Linq
Imports System.Threading
Imports System.Threading.Tasks
Imports GaldeLio.Common5
Imports System.Text.RegularExpressions
Imports Microsoft.Win32

Public Module DatabaseFn
    ''' <summary>
    ''' Pause between deadlock retries used by CheckSQLDatabaseOptions. The Retry functions take
    ''' their own interval argument, which also defaults to 250 milliseconds.
    ''' </summary>
    Private Const RETRY_INTERVAL_MS As Integer = 250

    ''' <summary>Read description from a database as a particular type of object</summary>
    ''' <exception cref="InvalidCastException">If the column cannot be cast to type T</exception>
    Friend Function SafeItem(reader As DbDataReader, colField As String, defaultValue As Object) As Object
        Try
            Dim retVal As Object = reader(colField)
            ' The DBNull test compares against the single shared DBNull.Value instance, so only a
            ' database null takes the default branch; an empty string or zero is returned as is.
            If retVal IsNot DBNull.Value Then
                Return retVal
            Else
                Return defaultValue
            End If
        Catch ex As Exception
            Return defaultValue
        End Try
    End Function

    ''' <summary>Read description from a database as a particular type of object</summary>
    ''' <exception cref="InvalidCastException">If the column cannot be cast to type string</exception>
    Friend Function SafeItem(reader As DbDataReader, colField As String, defaultValue As String) As String
        Try
            Dim retVal As Object = reader(colField)
            If retVal IsNot DBNull.Value Then
                Return CStr(retVal)
            Else
                Return defaultValue
            End If
        Catch ex As Exception
            Return defaultValue
        End Try
    End Function

    ''' <summary>Read description from a database as a particular type of object</summary>
    ''' <exception cref="InvalidCastException">If the column cannot be cast to type T</exception>
    Friend Function SafeItem(Of T As Structure)(reader As DbDataReader, colField As String, defaultValue As T) As T
        Try
            Dim retVal As Object = reader(colField)
            If retVal IsNot DBNull.Value Then
                If GetType(T).IsEnum Then
                    Dim convertedValue As T = Nothing
                    ' Enum.TryParse accepts both member names and numeric strings, so a stored "2"
                    ' or "Second" maps when T has such a member. A number with no matching member,
                    ' such as 99, still parses to that numeric value of T rather than falling back
                    ' to the default.
                    If [Enum].TryParse(Of T)(retVal.ToString, convertedValue) Then
                        Return convertedValue
                    Else
                        Return defaultValue
                    End If
                ElseIf GetType(T) Is GetType(TimeSpan) Then
                    ' Converting through the text works whether the provider returns a TimeSpan or
                    ' a string such as "01:30:00", which becomes ninety minutes. Text the
                    ' converter cannot read throws and is turned into defaultValue by the Catch.
                    Return DirectCast(TypeDescriptor.GetConverter(GetType(T)).ConvertFromString(retVal.ToString()), T)
                Else
                    Return CType(retVal, T)
                End If
            Else
                Return defaultValue
            End If
        Catch ex As Exception
            Return defaultValue
        End Try
    End Function

    ''' <summary>Read description from a database as a particular type of object</summary>
    ''' <exception cref="InvalidCastException">If the column cannot be cast to type string</exception>
    Friend Function SafeItem(reader As SqlDataReader, colField As Integer, defaultValue As Object) As Object
        Dim retval As Object = reader(colField)
        If retval IsNot DBNull.Value Then
            Return retval
        Else
            Return defaultValue
        End If
    End Function

    ''' <summary>
    ''' Same behaviour as the DbDataReader overload taking a column name, for OleDb readers: DBNull
    ''' and any read failure both give defaultValue.
    ''' </summary>
    Friend Function SafeItem(reader As OleDb.OleDbDataReader, colField As String, defaultValue As Object) As Object
        Try
            Dim retVal As Object = reader(colField)
            If retVal IsNot DBNull.Value Then
                Return retVal
            Else
                Return defaultValue
            End If
        Catch ex As Exception
            Return defaultValue
        End Try
    End Function

    ''' <summary>Read description from a database as a particular type of object</summary>
    ''' <exception cref="InvalidCastException">If the column cannot be cast to type string</exception>
    Friend Function SafeItem(dataRow As DataRow, colField As String, defaultValue As Object) As Object
        Dim retval As Object = dataRow(colField)
        If retval IsNot DBNull.Value Then
            Return retval
        Else
            Return defaultValue
        End If
    End Function

    ''' <summary>Strips the provider, data type compatibility and initial catalog entries out of the connection string</summary>
    ''' <param name="connectionString">The connection string to be sanitised</param>
    ''' <returns>The connection string with those entries stripped</returns>
    Friend Function SanitiseConnectionString(connectionString As String) As String
        ' Null, empty or whitespace-only input returns an empty string rather than Nothing, so
        ' callers can append to the result directly.
        If String.IsNullOrWhiteSpace(connectionString) Then
            Return ""
        End If
        Dim arg() As String = connectionString.Split(";"c)
        Dim retVal As String = ""
        Dim i As Integer
        For i = 0 To arg.Count - 1
            ' Empty segments from doubled or trailing semicolons are skipped, so every kept entry
            ' is followed by exactly one ';' and the result never contains ";;".
            If arg(i) <> "" Then
                If Not arg(i).StartsWith("Provider", StringComparison.OrdinalIgnoreCase) AndAlso
                        Not arg(i).StartsWith("DataTypeCompatibility", StringComparison.OrdinalIgnoreCase) AndAlso
                        Not arg(i).StartsWith("Initial Catalog", StringComparison.OrdinalIgnoreCase) Then
                    retVal &= arg(i) & ";"
                End If
            End If
        Next
        Return retVal
    End Function

#Region "Read From DataTable"

    ''' <summary>
    ''' Uses "Value" as the column to read; lookup, conversion and fallback follow the four-argument
    ''' overload.
    ''' </summary>
    Public Function ReadSettingFromDataTable(Of T As Structure)(dataTable As DataTable, itemName As String, defaultValue As T) As T
        Return ReadSettingFromDataTable(Of T)(dataTable, itemName, defaultValue, "Value")
    End Function

    ''' <summary>
    ''' Finds rows through DataTable.Select on the Item column and converts the fieldName cell of
    ''' the first match to T. The cell is read through the DataRow overload of SafeItem with
    ''' defaultValue boxed as the fallback, so a DBNull cell converts the default itself. Any
    ''' failure returns defaultValue, including a table that lacks an Item or fieldName column or a
    ''' conversion that throws.
    ''' </summary>
    Public Function ReadSettingFromDataTable(Of T As Structure)(dataTable As DataTable, itemName As String, defaultValue As T, fieldName As String) As T
        If dataTable Is Nothing Then
            Return defaultValue
        End If
        If String.IsNullOrWhiteSpace(itemName) Then
            Return defaultValue
        End If
        Try
            ' Single quotes are doubled inside the filter's string literal, so item O'Brien
            ' becomes [Item]='O''Brien'. When several rows match, only rows(0) is used.
            Dim rows() As DataRow = dataTable.Select($"[Item]='{itemName.Replace("'", "''")}'")
            If rows Is Nothing OrElse rows.Count = 0 Then
                Return defaultValue
            End If
            If GetType(T).IsEnum Then
                Dim convertedValue As T = Nothing
                ' Enum settings are read as text and parsed, so the stored value may be either the
                ' member name or its number.
                If [Enum].TryParse(Of T)(CType(SafeItem(rows(0), fieldName, defaultValue), String), convertedValue) Then
                    Return convertedValue
                Else
                    Return defaultValue
                End If
            ElseIf GetType(T) Is GetType(TimeSpan) Then
                ' TimeSpan and Guid cells are converted from their text: "00:05:00" gives five
                ' minutes, and a standard Guid string gives that Guid. Unparsable text throws, and
                ' the Catch returns defaultValue.
                Return DirectCast(TypeDescriptor.GetConverter(GetType(T)).ConvertFromString(CType(SafeItem(rows(0), fieldName, defaultValue), String)), T)
            ElseIf GetType(T) Is GetType(Guid) Then
                Return CType(TypeDescriptor.GetConverter(GetType(T)).ConvertFromString(CType(SafeItem(rows(0), fieldName, defaultValue), String)), T)
            Else
                ' Other structures use Visual Basic CType, which also turns text such as "True" or
                ' "12" into a Boolean or an Integer.
                Return CType(SafeItem(rows(0), fieldName, defaultValue), T)
            End If
        Catch ex As Exception
            Return defaultValue
        End Try
    End Function

    ''' <summary>
    ''' Always reads the Value column and parses it with the invariant culture. A null table, a
    ''' blank itemName, no matching row or unparsable text returns defaultValue.
    ''' </summary>
    Public Function ReadNumericSettingFromDataTable(dataTable As DataTable, itemName As String, defaultValue As Double) As Double
        If dataTable Is Nothing Then
            Return defaultValue
        End If
        If String.IsNullOrWhiteSpace(itemName) Then
            Return defaultValue
        End If
        Try
            Dim rows() As DataRow = dataTable.Select($"[Item]='{itemName.Replace("'", "''")}'")
            If rows Is Nothing OrElse rows.Count = 0 Then
                Return defaultValue
            End If
            ' With the invariant culture the decimal separator is always '.', so a stored "2.5"
            ' reads as 2.5 whatever the machine's regional settings.
            Return Double.Parse(CType(SafeItem(rows(0), "Value", defaultValue), String), System.Globalization.CultureInfo.InvariantCulture)
        Catch ex As Exception
            Return defaultValue
        End Try
    End Function

    Public Function ReadSettingFromDataTable(dataTable As DataTable, itemName As String, defaultValue As String) As String
        Return ReadSettingFromDataTable(dataTable, itemName, defaultValue, "Value")
    End Function

    ''' <summary>
    ''' Unlike the generic overload, a null table, an empty itemName or any exception returns an
    ''' empty string, not defaultValue. defaultValue comes back only when no row matches or the cell
    ''' is DBNull. An itemName of Nothing compares equal to "" in Visual Basic and takes the
    ''' empty-string path. A whitespace-only name is searched for as given.
    ''' </summary>
    Public Function ReadSettingFromDataTable(dataTable As DataTable, itemName As String, defaultValue As String, fieldName As String) As String
        If dataTable Is Nothing Then
            Return ""
        End If
        If itemName = "" Then
            Return ""
        End If
        Try
            Dim Rows() As DataRow = dataTable.Select($"[Item]='{itemName.Replace("'", "''")}'")
            If Rows Is Nothing OrElse Rows.Count = 0 Then
                Return defaultValue
            End If
            Return CType(SafeItem(Rows(0), fieldName, defaultValue), String)
        Catch ex As Exception
            Return ""
        End Try
    End Function

#End Region

#Region "Read From Database"

    ''' <summary>Reads a setting from the current database</summary>
    ''' <param name="connection">The database connection to read this setting from</param>
    ''' <param name="itemName">The item name to be read</param>
    ''' <param name="defaultValue">The default value to be used should the database value not be present</param>
    ''' <returns>The setting information</returns>
    ''' <remarks>The call will automatically emit Database error messages if necessary</remarks>
    Public Function ReadSettingFromDatabase(Of T As Structure)(connection As SqlConnection, itemName As String, defaultValue As T, Optional useLegacySettings As Boolean = False) As T
        If connection Is Nothing Then
            Return defaultValue
        End If
        If itemName = "" Then
            Return defaultValue
        End If
        Try
            ' Only the table name is built into the SQL text, and it is always one of two fixed
            ' literals. The item name travels as a parameter.
            Using cmd As New SqlCommand($"SELECT [Value] FROM [{If(useLegacySettings, "Settings", "SettingsV5")}] WHERE [Item]=@Item", connection)
                cmd.Parameters.Add("@Item", SqlDbType.NVarChar).Value = itemName
                If GetType(T).IsEnum Then
                    Dim retval As Object = cmd.ExecuteScalar
                    If retval Is Nothing Then
                        Return defaultValue
                    End If
                    Dim convertedValue As T = Nothing
                    ' CStr of the scalar feeds Enum.TryParse, so both a member name and a numeric
                    ' string stored in Value are accepted.
                    If [Enum].TryParse(Of T)(CStr(retval), convertedValue) Then
                        Return convertedValue
                    Else
                        Return defaultValue
                    End If
                ElseIf GetType(T) Is GetType(TimeSpan) Then
                    Dim retval As Object = cmd.ExecuteScalar
                    If retval Is Nothing Then
                        Return defaultValue
                    End If
                    Return DirectCast(TypeDescriptor.GetConverter(GetType(T)).ConvertFromString(CStr(retval)), T)
                Else
                    Dim retval As Object = cmd.ExecuteScalar
                    If retval Is Nothing Then
                        Return defaultValue
                    End If
                    Return CType(retval, T)
                End If
            End Using
        Catch ex As Exception
            Return defaultValue
        End Try
    End Function

    ''' <summary>Reads a setting from the current database</summary>
    ''' <param name="connection">The database connection to read this setting from</param>
    ''' <param name="itemName">The item name to be read</param>
    ''' <param name="defaultValue">The default value to be used should the database value not be present</param>
    ''' <returns>The setting information</returns>
    ''' <remarks>The call will automatically emit Database error messages if necessary</remarks>
    Public Function ReadSettingFromDatabase(connection As SqlConnection, itemName As String, defaultValue As String, Optional useLegacySettings As Boolean = False) As String
        If connection Is Nothing Then
            Return ""
        End If
        If itemName = "" Then
            Return ""
        End If
        Try
            Using cmd As New SqlCommand($"SELECT [Value] FROM [{If(useLegacySettings, "Settings", "SettingsV5")}] WHERE [Item]=@Item", connection)
                cmd.Parameters.Add("@Item", SqlDbType.NVarChar).Value = itemName
                Dim retVal As String = CType(cmd.ExecuteScalar, String)
                If retVal Is Nothing Then
                    Return defaultValue
                End If
                Return retVal
            End Using
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>Reads a setting from the current database</summary>
    ''' <param name="connection">The database connection to read this setting from</param>
    ''' <param name="itemName">The item name to be read</param>
    ''' <param name="defaultValue">The default value to be used should the database value not be present</param>
    ''' <returns>The setting information</returns>
    ''' <remarks>The call will automatically emit Database error messages if necessary</remarks>
    Public Function ReadNumericSettingFromDatabase(connection As SqlConnection, itemName As String, defaultValue As Double, Optional useLegacySettings As Boolean = False) As String
        If connection Is Nothing Then
            Return ""
        End If
        If itemName = "" Then
            Return ""
        End If
        Try
            Using cmd As New SqlCommand($"SELECT [Value] FROM [{If(useLegacySettings, "Settings", "SettingsV5")}] WHERE [Item]=@Item", connection)
                cmd.Parameters.Add("@Item", SqlDbType.NVarChar).Value = itemName
                Dim retVal As String = CType(cmd.ExecuteScalar, String)
                If retVal Is Nothing Then
                    Return CStr(defaultValue)
                End If
                Return CStr(Double.Parse(retVal, System.Globalization.CultureInfo.InvariantCulture))
            End Using
        Catch ex As Exception
            Return ""
        End Try
    End Function
#End Region

    ''' <summary>Writes a setting to the current database</summary>
    ''' <param name="connection">The database connection to write this setting to</param>
    ''' <param name="itemName">The item name to be written</param>
    ''' <param name="itemValue">The item value</param>
    ''' <param name="defaultValue">The default setting.  If this is the current value then we can remove this setting</param>
    ''' <param name="silentMode">True to write the setting without outside interaction</param>
    ''' <returns>true if successful, false if failed</returns>
    ''' <remarks>This call automatically will present any error information to the user unless <paramref name="silentMode"></paramref> is true</remarks>
    Friend Function WriteSettingToDatabase(Of T As Structure)(connection As SqlConnection, itemName As String, itemValue As T, defaultValue As T, Optional silentMode As Boolean = False) As Boolean
        EnterMethod($"Itemname:'{itemName}',ItemValue:'{itemValue}',Default:'{defaultValue}'")
        If connection Is Nothing Then
            ExitMethod("No Connection Specified")
            Return False
        End If
        If itemName = "" Then
            ExitMethod("No ItemName Specified")
            Return False
        End If
        ' Equals on the structure compares values, so two TimeSpans of five minutes are equal.
        ' Deleting a row that does not exist affects nothing and still returns True.
        If itemValue.Equals(defaultValue) Then
            Append("Set to Default, so removing value", DebugMode.Normal, DebugIndent.None)
            Using cmd As New SqlCommand("DELETE FROM [SettingsV5] WHERE [Item]=@Item", connection)
                cmd.Parameters.Add("@Item", SqlDbType.NVarChar).Value = itemName
                Try
                    cmd.ExecuteNonQuery()
                    ExitMethod("Success")
                    Return True
                Catch ex As Exception
                    ' A failed delete is reported with silentMode forced to True, whatever the
                    ' caller passed.
                    ReportError($"failed to remove setting {itemName} from database", ex, True)
                    ExitMethod("Failed to remove default")
                    Return False
                End Try
            End Using
        End If
        Using cmd As New SqlCommand("UPDATE [SettingsV5] SET [Value]=@Value WHERE [Item]=@Item", connection)
            cmd.Parameters.Add("@Item", SqlDbType.NVarChar).Value = itemName
            cmd.Parameters.Add("@Value", SqlDbType.NVarChar).Value = itemValue.ToString
            Try
                Append($"Trying UPDATE", DebugMode.Normal, DebugIndent.None)
                ' ExecuteNonQuery returns the number of rows updated, and zero means itemName has
                ' no row yet. The UPDATE and INSERT are separate statements with no transaction
                ' around them. If another writer inserts the same Item in between, the primary key
                ' on Item rejects this INSERT, and the Catch reports it and returns False.
                If cmd.ExecuteNonQuery = 0 Then
                    Append("No UPDATE, so INSERTing", DebugMode.Normal, DebugIndent.None)
                    Using cmdInsert As New SqlCommand("INSERT INTO [SettingsV5] ([Item],[Value]) VALUES(@Item,@value)", connection)
                        cmdInsert.Parameters.Add("@Item", SqlDbType.NVarChar).Value = itemName
                        cmdInsert.Parameters.Add("@Value", SqlDbType.NVarChar).Value = itemValue.ToString
                        ' The INSERT's row count is only logged; reaching ExitMethod without an
                        ' exception counts as success.
                        Append(cmdInsert.ExecuteNonQuery & " INSERTed", DebugMode.Normal, DebugIndent.None)
                    End Using
                Else
                    Append("Value UPDATEd", DebugMode.Normal, DebugIndent.None)
                End If
                ExitMethod()
                Return True
            Catch ex As Exception
                ReportError($"writing a setting to the Database '{itemName}'", ex, silentMode)
                ExitMethod("failed to write setting")
                Return False
            End Try
        End Using
    End Function

    ''' <summary>Writes a setting to the current database</summary>
    ''' <param name="connection">The database connection to write this setting to</param>
    ''' <param name="itemName">The item name to be written</param>
    ''' <param name="itemValue">The item value</param>
    ''' <param name="defaultValue">The default setting.  If this is the current value then we can remove this setting</param>
    ''' <param name="silentMode">True to write the setting without outside interaction</param>
    ''' <returns>true if successful, false if failed</returns>
    ''' <remarks>This call automatically will present any error information to the user unless <paramref name="silentMode"></paramref> is true</remarks>
    Friend Function WriteSettingToDatabase(connection As SqlConnection, itemName As String, itemValue As String, defaultValue As String, Optional silentMode As Boolean = False) As Boolean
        EnterMethod($"Itemname:'{itemName}',ItemValue:'{itemValue}',Default:'{defaultValue}'")
        If connection Is Nothing Then
            ExitMethod("No Connection Specified")
            Return False
        End If
        If itemName = "" Then
            ExitMethod("No ItemName Specified")
            Return False
        End If
        ' Comparison is case-sensitive: "ABC" against a default of "abc" is written, not deleted.
        If itemValue = defaultValue Then
            Append("Set to Default, so removing value", DebugMode.Normal, DebugIndent.None)
            Using cmd As New SqlCommand("DELETE FROM [SettingsV5] WHERE [Item]=@Item", connection)
                cmd.Parameters.Add("@Item", SqlDbType.NVarChar).Value = itemName
                Try
                    cmd.ExecuteNonQuery()
                    ExitMethod("Success")
                    Return True
                Catch ex As Exception
                    ReportError($"failed to remove setting {itemName} from database", ex, True)
                    ExitMethod("Failed to remove default")
                    Return False
                End Try
            End Using
        End If
        Using cmd As New SqlCommand("UPDATE [SettingsV5] SET [Value]=@Value WHERE [Item]=@Item", connection)
            cmd.Parameters.Add("@Item", SqlDbType.NVarChar).Value = itemName
            cmd.Parameters.Add("@Value", SqlDbType.NVarChar).Value = itemValue
            Try
                Append("Trying UPDATE", DebugMode.Normal, DebugIndent.None)
                If cmd.ExecuteNonQuery = 0 Then
                    Append("No UPDATE, so INSERTing", DebugMode.Normal, DebugIndent.None)
                    Using cmdInsert As New SqlCommand("INSERT INTO [SettingsV5] ([Item],[Value]) VALUES(@Item,@value)", connection)
                        cmdInsert.Parameters.Add("@Item", SqlDbType.NVarChar).Value = itemName
                        cmdInsert.Parameters.Add("@Value", SqlDbType.NVarChar).Value = itemValue
                        Append(cmdInsert.ExecuteNonQuery & " INSERTed", DebugMode.Normal, DebugIndent.None)
                    End Using
                Else
                    Append("Value UPDATEd", DebugMode.Normal, DebugIndent.None)
                End If
                ExitMethod()
                Return True
            Catch ex As Exception
                ReportError($"writing a setting to the Database '{itemName}'", ex, silentMode)
                ExitMethod("failed to write setting")
                Return False
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Stores the Double formatted with the invariant culture, so 1234.5 becomes "1234.5" and both
    ''' numeric readers parse it back the same way on any machine. Equality with defaultValue is
    ''' exact: 0.1 + 0.2 differs from 0.3 and is stored. Double.Equals treats NaN as equal to NaN,
    ''' so a NaN default deletes the row.
    ''' </summary>
    Friend Function WriteNumericSettingToDatabase(connection As SqlConnection, itemName As String, itemValue As Double, defaultValue As Double, Optional silentMode As Boolean = False) As Boolean
        EnterMethod($"Itemname:'{itemName}',ItemValue:'{itemValue}',Default:'{defaultValue}'")
        If connection Is Nothing Then
            ExitMethod("No Connection Specified")
            Return False
        End If
        If itemName = "" Then
            ExitMethod("No ItemName Specified")
            Return False
        End If
        If itemValue.Equals(defaultValue) Then
            Append("Set to Default, so removing value", DebugMode.Normal, DebugIndent.None)
            Using cmd As New SqlCommand("DELETE FROM [SettingsV5] WHERE [Item]=@Item", connection)
                cmd.Parameters.Add("@Item", SqlDbType.NVarChar).Value = itemName
                Try
                    cmd.ExecuteNonQuery()
                    ExitMethod("Success")
                    Return True
                Catch ex As Exception
                    ReportError($"failed to remove setting {itemName} from database", ex, True)
                    ExitMethod("Failed to remove default")
                    Return False
                End Try
            End Using
        End If
        Using cmd As New SqlCommand("UPDATE [SettingsV5] SET [Value]=@Value WHERE [Item]=@Item", connection)
            cmd.Parameters.Add("@Item", SqlDbType.NVarChar).Value = itemName
            ' Invariant formatting writes no group separators and always uses '.' as the decimal
            ' point, keeping the stored text independent of the user's regional settings.
            cmd.Parameters.Add("@Value", SqlDbType.NVarChar).Value = itemValue.ToString(System.Globalization.CultureInfo.InvariantCulture)
            Try
                If cmd.ExecuteNonQuery = 0 Then
                    Append("No UPDATE, so INSERTing", DebugMode.Normal, DebugIndent.None)
                    Using cmdInsert As New SqlCommand("INSERT INTO [SettingsV5] ([Item],[Value]) VALUES(@Item,@value)", connection)
                        cmdInsert.Parameters.Add("@Item", SqlDbType.NVarChar).Value = itemName
                        cmdInsert.Parameters.Add("@Value", SqlDbType.NVarChar).Value = itemValue.ToString(System.Globalization.CultureInfo.InvariantCulture)
                        Append(cmdInsert.ExecuteNonQuery & " INSERTed", DebugMode.Normal, DebugIndent.None)
                    End Using
                Else
                    Append("Value UPDATEd", DebugMode.Normal, DebugIndent.None)
                End If
                ExitMethod()
                Return True
            Catch ex As Exception
                ReportError($"writing a setting to the Database '{itemName}'", ex, silentMode)
                ExitMethod("failed to write setting")
                Return False
            End Try
        End Using

    End Function

#Region "Check Database exists"

    ''' <summary>
    ''' Opens a separate connection to master and counts sysdatabases rows with the given name, so
    ''' only server-level access is needed, not access to the target database. ";Initial
    ''' Catalog=master" is appended to serverConnectionString, so a string from
    ''' SanitiseConnectionString, which carries no catalog entry, ends up pointing at master. Errors
    ''' are reported, silently if requested, and return False, so False covers both an absent
    ''' database and an unknown state.
    ''' </summary>
    Friend Function CheckDatabaseExists(serverConnectionString As String, databaseName As String, silentMode As Boolean) As Boolean
        EnterMethod2(DebugMode.Normal, $"ConnectionString:'{serverConnectionString}', DatabaseName='{databaseName}'")
        Dim localConnectionString As String = serverConnectionString & ";Initial Catalog=master"
        Dim SQLString As String = "SELECT COUNT(dbid) FROM MASTER.DBO.SYSDATABASES WHERE [Name]=@DatabaseName"
        Dim retVal As Boolean = False
        ' The wait cursor is created only in interactive mode and is disposed on both the success
        ' and the failure path.
        Dim wc As WaitCursor = Nothing
        If Not silentMode Then
            wc = New WaitCursor
        End If
        Try
            Using sqlcn As New SqlConnection(localConnectionString)
                sqlcn.Open()
                Using sqlCmd As New SqlClient.SqlCommand(SQLString, sqlcn)
                    sqlCmd.Parameters.Add("@DatabaseName", SqlDbType.NVarChar).Value = databaseName
                    ' COUNT comes back as a boxed integer; the late-bound comparison with 0 is
                    ' True for one or more matching names.
                    retVal = sqlCmd.ExecuteScalar > 0
                End Using
            End Using
            ExitMethod2(DebugMode.Normal, "Result:" & CStr(retVal))
            If wc IsNot Nothing Then
                wc.Dispose()
                wc = Nothing
            End If
            Return retVal
        Catch ex As Exception
            If wc IsNot Nothing Then
                ' On failure, the cursor override is switched off before ReportError runs, and the
                ' cursor object is disposed only after the report.
                wc.DisableCursorOverride = True
            End If
            ReportError($"checking to see of the database '{databaseName}' exists via connection '{serverConnectionString}'", ex, silentMode)
            ExitMethod2(DebugMode.Normal, "Failed")
            If wc IsNot Nothing Then
                wc.Dispose()
                wc = Nothing
            End If
            Return False
        End Try
    End Function

#End Region

#Region "CheckTable exists"

    ''' <summary>
    ''' Counts user tables (type 'U') with that name in sys.tables of the connection's current
    ''' database, in any schema. The optional transaction must be passed while the connection has a
    ''' local transaction open, as ValidateDatabase does, because SqlClient refuses commands that do
    ''' not enlist in it. A null connection or empty name returns False without querying. A query
    ''' failure is reported and also returns False.
    ''' </summary>
    Friend Function CheckTableExists(databaseConnection As SqlConnection, tableName As String, Optional transaction As SqlTransaction = Nothing, Optional silentMode As Boolean = False) As Boolean
        If databaseConnection Is Nothing Then
            Return False
        End If
        If String.IsNullOrEmpty(tableName) Then
            Return False
        End If
        Try
            Const SQLStringCheckTableExists As String = "SELECT count(name) from sys.tables WHERE NAME=@TableName AND TYPE = 'U'"
            Using cmd As New SqlCommand(SQLStringCheckTableExists, databaseConnection, transaction)
                cmd.Parameters.Add("@TableName", SqlDbType.NVarChar).Value = tableName
                Return cmd.ExecuteScalar > 0
            End Using
        Catch ex As Exception
            ReportError($"checking to see if the table '{tableName}' exists in the database connection {databaseConnection.ConnectionString} ", ex, silentMode)
            Return False
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Passes an empty description, so when DescriptionV5 is created without an older table, an
    ''' interactive call will prompt for one.
    ''' </summary>
    Friend Function ValidateDatabase(databaseConnection As SqlConnection, databaseType As DatabaseDescription.DatabaseTypeEnum, silentMode As Boolean) As Boolean
        Return ValidateDatabase(databaseConnection, databaseType, "", silentMode)
    End Function

    ''' <summary>
    ''' Ensures the DescriptionV5 and SettingsV5 tables exist on an open connection, creating each
    ''' in its own transaction and leaving existing tables untouched. A failure inside either
    ''' transaction is reported, rolled back and returns False. A failure to start a transaction is
    ''' reported, but validation continues to the next table and can still return True.
    ''' </summary>
    Friend Function ValidateDatabase(databaseConnection As SqlConnection, databaseType As DatabaseDescription.DatabaseTypeEnum, newDescription As String, silentMode As Boolean) As Boolean
        'Look for the Description table,If it doesn't exist then convert the current description information
        If databaseConnection Is Nothing Then
            Return False
        End If
        Dim wc As WaitCursor = Nothing
        If Not silentMode Then
            wc = New WaitCursor
        End If
        ' Existing descriptions are read before BeginTransaction. Once the transaction is open,
        ' every command on this connection has to carry it.
        If Not CheckTableExists(databaseConnection, "DescriptionV5", Nothing, silentMode) Then
            Dim existingdescriptions As List(Of DatabaseDescription) = DatabaseDescription.ReadFromDatabase(databaseConnection, Nothing, silentMode)
            Try
                Using transaction As SqlTransaction = databaseConnection.BeginTransaction

                    Try
                        'Create the table
                        Const SQLStringCreateTable As String = "CREATE TABLE [dbo].[DescriptionV5](
	                                                                        [Type] [int] NOT NULL,
	                                                                        [SubType] [int] NOT NULL,
	                                                                        [Description] [nvarchar](200) NOT NULL,
	                                                                        [Version] [real] NOT NULL,
	                                                                        [LastAccessedDateUtc] [datetime] NULL,
	                                                                        [LastAccessedSoftware] [nvarchar](200) NULL,
                                                                         CONSTRAINT [PK_DescriptionV5] PRIMARY KEY CLUSTERED 
                                                                        (
	                                                                        [Type] ASC,
	                                                                        [SubType] ASC
                                                                        )WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]
                                                                        ) ON [PRIMARY]"
                        Using cmd As New SqlCommand(SQLStringCreateTable, databaseConnection, transaction)
                            cmd.ExecuteNonQuery()
                        End Using
                        'If the old Description table exists, then we'll assume we're a v4 style database and copy the descriptions to the DescriptionV5 table
                        If CheckTableExists(databaseConnection, "Description", transaction, silentMode) Then
                            For Each existingDescription As DatabaseDescription In existingdescriptions
                                    Using cmdInsertItem As New SqlCommand("INSERT INTO DescriptionV5 ([Type],[SubType],[Description],[Version],[LastAccessedDateUtc],[LastAccessedSoftware]) " &
                                          " VALUES (@Type,@SubType,@Description,@Version,@LastAccessedDateUtc,@LastAccessedSoftware)", databaseConnection, transaction)
                                        With cmdInsertItem.Parameters
                                            .Add("@Type", SqlDbType.Int).Value = existingDescription.DatabaseType
                                            .Add("@SubType", SqlDbType.Int).Value = existingDescription.DatabaseSubType
                                            .Add("@Description", SqlDbType.NVarChar).Value = existingDescription.Description
                                            .Add("@Version", SqlDbType.Real).Value = existingDescription.Version
                                            ' A last-accessed time not after the cutoff is treated
                                            ' as never set and replaced with the current UTC time,
                                            ' so every copied row gets a usable date.
                                            If existingDescription.LastAccessedDateTime <= New Date(1970, 1, 1) Then
                                                existingDescription.LastAccessedDateTime = Date.UtcNow
                                            End If
                                            ' ToUniversalTime leaves a value whose Kind is Utc
                                            ' unchanged and treats Local or Unspecified values as
                                            ' local time.
                                            .Add("@LastAccessedDateUtc", SqlDbType.DateTime).Value = existingDescription.LastAccessedDateTime.ToUniversalTime
                                            .Add("@LastAccessedSoftware", SqlDbType.NVarChar).Value = existingDescription.LastAccessedSoftware
                                            cmdInsertItem.ExecuteNonQuery()
                                        End With
                                    End Using
                            Next
                        Else
                            Dim newDescriptionInfo As String = newDescription
                            ' With no description from the caller, fixed default text is used. In
                            ' interactive mode the user is also prompted, with answers limited to
                            ' 250 characters.
                            If String.IsNullOrEmpty(newDescriptionInfo) Then
                                newDescriptionInfo = "My station's database"
                                If Not silentMode Then
                                    If wc IsNot Nothing Then
                                        ' The cursor override is switched off while the prompt is
                                        ' shown and switched back on after a confirmed answer.
                                        wc.DisableCursorOverride = True
                                    End If
                                    Dim agib As New GoodInputBoxParams With {.MaxAnswerLength = 250}
                                    ' If the prompt returns False, the method returns without
                                    ' Commit. Leaving the Using block disposes the uncommitted
                                    ' transaction, which rolls back the CREATE TABLE, so the next
                                    ' validation finds no DescriptionV5 table and starts again.
                                    If Not GoodInputbox.Show($"What is the description for your {EnumFunctions.GetEnumDescription(databaseType)} database?", newDescriptionInfo, newDescriptionInfo, "Validate Database", agib) Then
                                        If wc IsNot Nothing Then
                                            wc.Dispose()
                                            wc = Nothing
                                        End If
                                        Return False
                                    End If
                                    If wc IsNot Nothing Then
                                        wc.DisableCursorOverride = False
                                    End If
                                End If
                            End If
                            Using cmdInsertItem As New SqlCommand("INSERT INTO DescriptionV5 ([Type],[SubType],[Description],[Version],[LastAccessedDateUtc],[LastAccessedSoftware]) " &
                                      " VALUES (@Type,@SubType,@Description,@Version,@LastAccessedDateUtc,@LastAccessedSoftware)", databaseConnection, transaction)
                                With cmdInsertItem.Parameters
                                    ' The new row records databaseType with SubType 0 and Version
                                    ' 0. SetDatabaseVersion and SetDatabaseLastAccessedAsync later
                                    ' match rows on SubType alone.
                                    .Add("@Type", SqlDbType.Int).Value = databaseType
                                    .Add("@SubType", SqlDbType.Int).Value = 0
                                    .Add("@Description", SqlDbType.NVarChar).Value = newDescriptionInfo
                                    .Add("@Version", SqlDbType.Real).Value = 0
                                    ' Both last-accessed columns start as NULL until
                                    ' SetDatabaseLastAccessedAsync fills them.
                                    .Add("@LastAccessedDateUtc", SqlDbType.Date).Value = DBNull.Value
                                    .Add("@LastAccessedSoftware", SqlDbType.NVarChar).Value = DBNull.Value
                                    cmdInsertItem.ExecuteNonQuery()
                                End With
                            End Using
                        End If
                        ' One commit covers the CREATE TABLE and every inserted row, so other
                        ' sessions never see the table empty or half copied.
                        transaction.Commit()
                    Catch ex As Exception
                        If wc IsNot Nothing Then
                            wc.DisableCursorOverride = True
                        End If
                        ReportError($"creating the Description table for the database '{databaseConnection.ConnectionString}'", ex, silentMode)
                        transaction.Rollback()
                        If wc IsNot Nothing Then
                            wc.Dispose()
                            wc = Nothing
                        End If
                        Return False
                    End Try
                End Using
            Catch ex3 As Exception
                ' Reached when BeginTransaction, or the rollback itself, throws. Execution then
                ' continues with the settings table check.
                ReportError("checking the database connection to read in older style description information ", ex3, silentMode)
            End Try
        End If

        'Look for the settings table, if it doesn't exist then create it
        If Not CheckTableExists(databaseConnection, "SettingsV5", Nothing, silentMode) Then
            'If the Settings table doesn't exist, then create the table so that we can then populate it either from the old table
            'or by asking the application to rebuild it
            'So, try and create the table
            Try
                ' SettingsV5 uses Item, up to 250 characters, as its primary key, which the
                ' update-then-insert writers rely on. Value holds up to 1024 characters and may be
                ' NULL.
                Using transaction As SqlTransaction = databaseConnection.BeginTransaction
                    Try
                        Const SQLStringCreateTable As String = "CREATE TABLE [dbo].[SettingsV5](
	                                                                    [Item] [nvarchar](250) NOT NULL,
	                                                                    [Value] [nvarchar](1024) NULL,
                                                                     CONSTRAINT [PK_SettingsV5] PRIMARY KEY CLUSTERED 
                                                                    (
	                                                                    [Item] ASC
                                                                    )WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]
                                                                    ) ON [PRIMARY]"
                        Using cmd As New SqlCommand(SQLStringCreateTable, databaseConnection, transaction)
                            cmd.ExecuteNonQuery()
                        End Using
                        transaction.Commit()
                    Catch ex As Exception
                        If wc IsNot Nothing Then
                            wc.DisableCursorOverride = True
                        End If
                        ReportError($"creating the SettingsV5 table for the connection '{databaseConnection.ConnectionString}'", ex, silentMode)
                        transaction.Rollback()
                        If wc IsNot Nothing Then
                            wc.Dispose()
                            wc = Nothing
                        End If
                        Return False
                    End Try

                End Using
            Catch ex3 As Exception
                ' As with the description table, a failure to start this transaction is reported
                ' but does not stop the method from returning True.
                ReportError("checking the database connection to read in older style settings information ", ex3, silentMode)
            End Try
        End If
        If wc IsNot Nothing Then
            wc.Dispose()
            wc = Nothing
        End If
        Return True
    End Function

    ''' <summary>
    ''' Sets Version on every DescriptionV5 row with the given SubType, whatever its Type. Zero
    ''' matching rows still returns True; only an exception returns False, after a report. The
    ''' Single is sent as SQL real, the column's type.
    ''' </summary>
    Friend Function SetDatabaseVersion(ByVal databaseConnection As SqlConnection, ByVal subType As Integer, ByVal version As Single, silentMode As Boolean) As Boolean
        If databaseConnection Is Nothing Then
            Return False
        End If
        Try
            Using cmd As New SqlCommand("UPDATE DescriptionV5 SET [Version]=@Version WHERE [SubType]=@SubType", databaseConnection)
                With cmd.Parameters
                    .Add("@SubType", SqlDbType.Int).Value = subType
                    .Add("@Version", SqlDbType.Real).Value = version
                End With
                cmd.ExecuteNonQuery()
                Return True
            End Using
        Catch ex As Exception
            ReportError($"updating the Database Version number {version} (sub type {subType}) for the connection '{databaseConnection.ConnectionString}'", ex, silentMode)
            Return False
        End Try
    End Function

    ''' <summary>Retries an execute query 4 times in event of a deadlock condition</summary>
    ''' <param name="command">The command to be executed</param>
    ''' <param name="retryCount">The number of times the request should be retried</param>
    ''' <param name="retryIntervalMs">The time to wait between each retry</param>
    ''' <returns>The number of rows effected</returns>
    ''' <remarks></remarks>
    Friend Function ExecuteNonQueryRetry(command As SqlCommand, Optional retryCount As Integer = 5, Optional retryIntervalMs As Integer = 250) As Integer
        Do
            Try
                Return command.ExecuteNonQuery
            Catch ex As SqlException
                If ex.Number <> 1205 Then
                    Append($"Command.ExecuteNonQuery ('{command.CommandText}') Failed with SQL exception {ex.Message}", DebugMode.Normal, DebugIndent.None)
                    Throw
                End If
                Append($"Command.ExecuteNonQuery ('{command.CommandText}') Failed with deadlock exception, retrycount={retryCount.ToString}", DebugMode.Normal, DebugIndent.None)
                retryCount -= 1
                ' The count drops below zero only after the last permitted attempt has failed.
                ' Throw rethrows the original deadlock exception with its stack trace.
                If retryCount < 0 Then
                    Throw
                End If
                System.Threading.Thread.Sleep(retryIntervalMs)
            Catch ex As Exception
                Append($"Command.ExecuteNonQuery ('{command.CommandText}') Failed with exception {ex.Message}", DebugMode.Normal, DebugIndent.None)
                Throw
            End Try
        Loop While retryCount >= 0
        Return -1
    End Function

    ''' <summary>Retries an execute query 4 times in event of a deadlock condition</summary>
    ''' <param name="command">The command to be executed</param>
    ''' <param name="retryCount">The number of times the request should be retried</param>
    ''' <param name="retryIntervalMs">The time to wait between each retry</param>
    ''' <returns>The value returned from the command.ExecuteScalar method</returns>
    ''' <remarks></remarks>
    Friend Function ExecuteScalarRetry(command As SqlCommand, Optional retryCount As Integer = 5, Optional retryIntervalMs As Integer = 250) As Object
        Do
            Try
                Return command.ExecuteScalar
            Catch ex As SqlException
                If ex.Number <> 1205 Then
                    Throw
                End If
                Append($"Command.ExecuteScalarRetry ('{command.CommandText}') Failed with deadlock error, retrycount={retryCount.ToString}", DebugMode.Normal, DebugIndent.None)
                retryCount -= 1
                If retryCount < 0 Then
                    Throw
                End If
                System.Threading.Thread.Sleep(retryIntervalMs)
            Catch ex As Exception
                Throw
            End Try
        Loop While retryCount >= 0
        Return -1
    End Function

    ''' <summary>Retries an execute reader up to 4 times in event of a deadlock condition</summary>
    ''' <param name="command">The command to be executed</param>
    ''' <param name="retryCount">The number of times the request should be retried</param>
    ''' <param name="retryIntervalMs">The time to wait between each retry</param>
    ''' <returns>The value returned from the command.ExecuteScalar method</returns>
    ''' <remarks></remarks>
    Friend Function ExecuteReaderRetry(command As SqlCommand, Optional retryCount As Integer = 5, Optional retryIntervalMs As Integer = 250) As SqlDataReader
        Do
            Try
                Return command.ExecuteReader
            Catch ex As SqlException
                If ex.Number <> 1205 Then
                    Throw
                End If
                Append($"Command.ExecuteReaderRetry ('{command.CommandText}') Failed with deadlock error, retrycount={retryCount.ToString}", DebugMode.Normal, DebugIndent.None)
                retryCount -= 1
                If retryCount < 0 Then
                    Throw
                End If
                System.Threading.Thread.Sleep(retryIntervalMs)
            Catch ex As Exception
                Throw
            End Try
        Loop While retryCount >= 0
        Return Nothing
    End Function

    ''' <summary>
    ''' Splits a script into batches at lines holding only GO, in any letter case, optionally
    ''' followed by a number and/or a '--' comment. Blank pieces are then dropped, and spaces, CR
    ''' and LF are trimmed from both ends of each piece. "CREATE TABLE A(x int)\r\nGO\r\nINSERT INTO
    ''' A VALUES(1)" yields two statements. A number after GO is consumed as part of the separator,
    ''' and the batch before it still runs once. The sequence is lazy and evaluated when enumerated.
    ''' </summary>
    Friend Function SplitSqlStatements(sqlScript As String) As IEnumerable(Of String)
        ' Multiline makes ^ and $ match at every line boundary. GO must therefore stand alone on
        ' its line, and words such as GOTO or a GO inside a longer line do not split.
        Const splitPattern As String = "^\s*GO\s*\d*\s*($|\-\-.*$)"
        ' Split by "GO" statements
        Dim statements As String() =
            Regex.Split(sqlScript,
            splitPattern, RegexOptions.Multiline Or RegexOptions.IgnorePatternWhitespace Or RegexOptions.IgnoreCase)
        ' Remove empties, trim, and return
        Return _
            statements.
            Where(Function(x) Not String.IsNullOrWhiteSpace(x)).
            Select(Function(x) x.Trim(" "c, ControlChars.Cr, ControlChars.Lf))
    End Function

    ''' <summary>
    ''' Executes the batches from SplitSqlStatements in order on cn without a transaction, so
    ''' batches already run stay applied if a later one fails. Errors meaning an object already
    ''' exists, an index to drop is missing, or duplicates blocked a unique index are ignored, and
    ''' the script carries on. Any other error is reported and stops the script, returning False.
    ''' </summary>
    Friend Function ExecuteSQLScript(cn As SqlConnection, sqlScript As String, silentMode As Boolean) As Boolean
        Dim sqlStatements As IEnumerable(Of String) = SplitSqlStatements(sqlScript)
        For Each sqlStatement In sqlStatements
            Append($"Executing SQL Script '{sqlStatement}'", DebugMode.Normal, DebugIndent.None)
            Try
                Using cmd As New SqlCommand(sqlStatement, cn)
                    Try
                        ' The row count is converted to Boolean and not used; only whether the
                        ' statement throws matters.
                        Dim result As Boolean = cmd.ExecuteNonQuery
                    Catch ex As SqlException When ex.Number = 2714
                        '2714 Is the error When you do a CREATE a second time
                    Catch ex As SqlException When ex.Number = 1913
                        '1913 Is the error When you do a CREATE a second time
                    Catch ex As SqlException When ex.Number = 3701
                        '3701 is index does not exist error when dropping an index (when re-creating the database it may have already been dropped
                    Catch ex As SqlException When ex.Number = 1505 ' CREATE UNIQUE INDEX terminated because a duplicate key was found
                    Catch ex As SqlException
                        ReportError($"executing the the SQL script '{sqlStatement}'", ex, silentMode)
                        Return False
                    Catch ex As Exception
                        ReportError($"executing the the SQL script '{sqlStatement}'", ex, silentMode)
                        Return False
                    End Try
                End Using
            Catch ex2 As Exception
                ' Reached only if creating or disposing the command itself throws; execution
                ' errors are handled by the inner Try.
                ReportError($"creating a SQL Comand to execute the script '{sqlStatement}'", ex2, silentMode)
                Return False
            End Try
        Next
        Return True
    End Function

    ''' <summary>Creates a new transaction scope object suitable for database access with a specific isolation level</summary>
    ''' <param name="isolationLevel">The isolation level.  We default to read committed</param>
    ''' <returns>A new TransactionScope to be used with an 'Using' clause</returns>
    Public Function CreateTransactionScope(Optional isolationLevel As System.Transactions.IsolationLevel = Transactions.IsolationLevel.ReadCommitted) As System.Transactions.TransactionScope
        Dim transactionOptions As New System.Transactions.TransactionOptions With {.IsolationLevel = isolationLevel, .Timeout = System.Transactions.TransactionManager.MaximumTimeout}
        Return New System.Transactions.TransactionScope(System.Transactions.TransactionScopeOption.RequiresNew, transactionOptions, System.Transactions.TransactionScopeAsyncFlowOption.Enabled)
    End Function

    ''' <summary>Sets the isolation level back to 'normal' (Serizalizeable) - this is required as setting the Sql Isolation level overrided TransactionScope values</summary>
    ''' <param name="cn">The connection that is used to rest the mode</param>
    ''' <remarks></remarks>
    Public Sub ResetIsolationLevel(cn As SqlConnection)
        If cn Is Nothing Then
            Exit Sub
        End If
        Try
            cn.BeginTransaction.Commit()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Bit flags combined with Or to choose which checks CheckSQLDatabaseOptions runs.
    ''' HasValidOwner Or BrokerIsEnabled is 5, and all four together make 15.
    ''' </summary>
    <Flags>
    Friend Enum CheckSQLDbOptionsFlags
        HasValidOwner = 1
        ReadCommittedSnapshotIsOn = 2
        BrokerIsEnabled = 4
        SetAutoCloseToOff = 8
    End Enum

    ''' <summary>
    ''' Runs the chosen checks in a fixed order: owner, read-committed snapshot, broker, then
    ''' auto-close. Each reads the current state and issues ALTER DATABASE only when a change is
    ''' needed. A failed ALTER for snapshot, broker or auto-close is reported, tracing ends, and the
    ''' method returns False at once, skipping the later checks. Problems in the owner check never
    ''' make it return False.
    ''' </summary>
    Friend Function CheckSQLDatabaseOptions(sqlConnection As SqlConnection, databaseName As String, options As CheckSQLDbOptionsFlags, silentMode As Boolean) As Boolean
        EnterMethod2(DebugMode.Normal, $"Options: {options.ToString}")
        ' Doubling ']' keeps the name inside one bracketed identifier: a]b becomes [a]]b]. Nothing
        ' becomes an empty name. The sys.databases lookups pass the unquoted name as a parameter
        ' instead.
        Dim quotedDatabaseName As String = If(databaseName, "").Replace("]", "]]")
        If (options And CheckSQLDbOptionsFlags.HasValidOwner) <> 0 Then
            Append("Checking Database Owner via SID", DebugMode.Normal, DebugIndent.None)
            ' suser_sname returns NULL when the dbo SID of the connection's current database maps
            ' to no server login, which triggers the switch of owner to sa. The lookup uses the
            ' current database, while the ALTER names databaseName.
            Using cmd As New SqlCommand("select suser_sname((select sid from sys.database_principals where name = N'dbo'));", sqlConnection)
                Try
                    ' Any exception from the owner query is swallowed by the outer Catch without a
                    ' report, and the remaining checks still run.
                    Dim retVal As Object = ExecuteScalarRetry(cmd, 5, RETRY_INTERVAL_MS)
                    If IsDBNull(retVal) Then
                        Append($"Setting dbo to sa", DebugMode.Normal, DebugIndent.None)
                        Using cmdSetDBOwner As New SqlCommand($"ALTER AUTHORIZATION ON DATABASE::[{quotedDatabaseName}] TO [sa]", sqlConnection)
                            Try
                                ExecuteNonQueryRetry(cmdSetDBOwner, 5, RETRY_INTERVAL_MS)
                            Catch ex As Exception
                                ReportError($"resetting the Database Owner for the database '{databaseName}' to 'sa' (which was being attempted because the current database owner is not set)", ex, silentMode)
                            End Try
                        End Using
                    Else
                        Append($"Current dbo:'{retVal}'", DebugMode.Normal, DebugIndent.None)
                    End If
                Catch ex As Exception
                End Try
            End Using
        End If
        If (options And CheckSQLDbOptionsFlags.ReadCommittedSnapshotIsOn) <> 0 Then
            Dim isolationLevelIsCorrect = False
            Append("Checking Isolation Level", DebugMode.Normal, DebugIndent.None)
            Using isolationLevelCmd As New SqlCommand("Select is_read_committed_snapshot_on FROM sys.databases WHERE name=@DBName", sqlConnection)
                isolationLevelCmd.Parameters.Add("@DBName", SqlDbType.NVarChar).Value = databaseName
                Try
                    ' If the read fails, isolationLevelIsCorrect stays False and the ALTER is
                    ' still attempted. CBool of Nothing, returned when no database has that name,
                    ' also gives False.
                    isolationLevelIsCorrect = CBool(ExecuteScalarRetry(isolationLevelCmd, 5, RETRY_INTERVAL_MS))
                Catch ex As Exception
                    ReportError($"reading the database Isolation Level for the database '{databaseName}' (this may cause problems With reading And writing information from the database)", ex, silentMode)
                End Try
            End Using
            If Not isolationLevelIsCorrect Then
                Append("Altering Isolation Level", DebugMode.Normal, DebugIndent.None)
                Try
                    ' Turning READ_COMMITTED_SNAPSHOT on needs the database free of other active
                    ' connections, so this can fail while other sessions are connected; that
                    ' failure returns False.
                    Using isolationLevelCmd As New SqlCommand($"ALTER DATABASE [{quotedDatabaseName}] Set READ_COMMITTED_SNAPSHOT On", sqlConnection)
                        isolationLevelCmd.ExecuteNonQuery()
                    End Using
                Catch ex As Exception
                    ReportError("SQL altering the database To Set the Database Isolation Level", ex, silentMode)
                    ExitMethod2(DebugMode.Normal, "Failed To ALTER the database To Set the isolation level")
                    Return False
                End Try
            End If
        End If
        If (options And CheckSQLDbOptionsFlags.BrokerIsEnabled) <> 0 Then
            'Check (and set) the database broker status
            Dim brokerStatusOK As Boolean = False
            Append("Checking Broker is enabled", DebugMode.Normal, DebugIndent.None)
            Using brokerCmd As New SqlCommand("Select is_broker_enabled FROM sys.databases WHERE name=@DBName", sqlConnection)
                brokerCmd.Parameters.Add("@DBName", SqlDbType.NVarChar).Value = databaseName
                Try
                    ' As with the isolation check, a failed or empty read leaves brokerStatusOK
                    ' False, so enabling the broker is attempted anyway.
                    brokerStatusOK = CBool(ExecuteScalarRetry(brokerCmd, 5, RETRY_INTERVAL_MS))
                Catch ex As Exception
                    ReportError($"reading the state of the database Broker for the database '{databaseName}' (this may cause problems with automatically refreshing information from the database)", ex, silentMode)
                End Try
            End Using

            If Not brokerStatusOK Then
                Try
                    Append("Setting Broker is enabled", DebugMode.Normal, DebugIndent.None)
                    ' WITH ROLLBACK IMMEDIATE rolls back other sessions' open transactions, so the
                    ' ALTER can get the exclusive access it needs instead of waiting.
                    Using brokerCmd As New SqlCommand($"ALTER DATABASE [{quotedDatabaseName}] Set ENABLE_BROKER With ROLLBACK IMMEDIATE", sqlConnection)
                        brokerCmd.ExecuteNonQuery()
                    End Using
                Catch ex As Exception
                    ReportError("SQL altering the database To activate the SQL Broker", ex, silentMode)
                    ExitMethod2(DebugMode.Normal, "Failed To ALTER the database To ENABLE BROKER")
                    Return False
                End Try
            End If
        End If

        If (options And CheckSQLDbOptionsFlags.SetAutoCloseToOff) <> 0 Then
            'Now Unset Auto Close..
            Dim autoCloseWasOn As Boolean = False
            Append("Checking AutoClose state", DebugMode.Normal, DebugIndent.None)
            Using autoCloseCmd As New SqlCommand("Select is_auto_close_on FROM sys.databases WHERE name=@DBName", sqlConnection)
                autoCloseCmd.Parameters.Add("@DBName", SqlDbType.NVarChar).Value = databaseName
                Try
                    ' Here a failed read leaves autoCloseWasOn False, so no ALTER is attempted.
                    ' This fallback skips the change, the opposite of the snapshot and broker
                    ' checks.
                    autoCloseWasOn = CBool(ExecuteScalarRetry(autoCloseCmd, 5, RETRY_INTERVAL_MS))
                Catch ex As Exception
                    ReportError($"reading the state of the database autoclose for the database '{databaseName}'", ex, silentMode)
                End Try
            End Using

            If autoCloseWasOn Then
                Try
                    Append("Setting AutoClose to false ", DebugMode.Normal, DebugIndent.None)
                    ' WITH NO_WAIT makes the ALTER fail at once, instead of waiting, when it
                    ' cannot complete immediately.
                    Using autoCloseCmd As New SqlCommand($"ALTER DATABASE [{quotedDatabaseName}] SET AUTO_CLOSE OFF WITH NO_WAIT ", sqlConnection)
                        autoCloseCmd.ExecuteNonQuery()
                    End Using
                Catch ex As Exception
                    ReportError("SQL altering the database To disable auto-close ", ex, silentMode)
                    ExitMethod2(DebugMode.Normal, "Failed To ALTER the database To AUTO_CLOSE OFF")
                    Return False
                End Try
            End If
        End If
        ExitMethod2(DebugMode.Normal, "Success")
        Return True
    End Function

    ''' <summary>
    ''' Demands unrestricted SqlClientPermission under code access security. It returns True when
    ''' the demand passes and False when it throws for any reason.
    ''' </summary>
    Friend Function CanRequestNotifications() As Boolean
        Try
            Dim perm As New System.Data.SqlClient.SqlClientPermission(System.Security.Permissions.PermissionState.Unrestricted)
            perm.Demand()

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>Gets a list of the local SQL DB instances installed on this machine</summary>
    ''' <returns>A list of the instance names </returns>
    ''' <remarks></remarks>
    Friend Function GetLocalSQLDBInstances(minimumVersion As Version) As List(Of String)
        EnterMethod2(DebugMode.Normal, "")
        Dim sqlServers As New List(Of String)
        Try
            For loop1 = 1 To If(Environment.Is64BitOperatingSystem, 2, 1)
                Using baseKey As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, If(loop1 = 1, RegistryView.Registry32, RegistryView.Registry64))
                    Using rkSql As RegistryKey = baseKey.OpenSubKey("SOFTWARE\Microsoft\Microsoft SQL Server\Instance Names\SQL", False)
                        ' A missing Instance Names\SQL key in a view just means no instances
                        ' there; the loop moves on to the next view.
                        If rkSql Is Nothing Then ' doesn't exist so exit
                        Else
                            For Each instance As String In rkSql.GetValueNames
                                If minimumVersion IsNot Nothing Then
                                    Try
                                        ' The value under each instance name is that instance's
                                        ' ID, which names the key holding its CurrentVersion.
                                        Dim instanceId As Object = rkSql.GetValue(instance)
                                        Using rkSqlVersion As RegistryKey = baseKey.OpenSubKey($"SOFTWARE\Microsoft\Microsoft SQL Server\{instanceId}\MSSQLServer\CurrentVersion", False)
                                            If rkSqlVersion IsNot Nothing Then
                                                ' Compares as System.Version, so 12.0.2000.8 passes
                                                ' a minimum of 11.0 and fails 13.0. A missing value
                                                ' or unparsable text throws, and Continue For skips
                                                ' that instance.
                                                If Version.Parse(CStr(rkSqlVersion.GetValue("CurrentVersion"))) >= minimumVersion Then
                                                    sqlServers.Add(Environment.MachineName & "\" & instance)
                                                End If
                                            End If
                                        End Using
                                    Catch ex As Exception
                                        Continue For
                                    End Try
                                Else
                                    sqlServers.Add(Environment.MachineName & "\" & instance)
                                End If
                            Next
                        End If
                    End Using
                End Using
            Next
            ' Distinct keeps the first occurrence of each name in its original order.
            Return (From entry As String In sqlServers Select entry Distinct).ToList
        Catch ex As Exception
            Return Nothing
        Finally
            ExitMethod2(DebugMode.Normal, "")
        End Try
    End Function

    ''' <summary>Gets a list of the local SQL DB versions installed on this machine</summary>
    ''' <returns>A list of the version numbers (e.g. 11.0 or 12.0)</returns>
    ''' <remarks></remarks>
    Friend Function GetLocalDBVersions() As List(Of String)
        EnterMethod2(DebugMode.Normal, "")
        Dim dbVersions As New List(Of String)
        Try
            Using baseKey As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, If(Environment.Is64BitOperatingSystem = True, RegistryView.Registry64, RegistryView.Registry32))
                Using rk As RegistryKey = baseKey.OpenSubKey("SOFTWARE\Microsoft\Microsoft SQL Server Local DB\Installed Versions", False)
                    If rk IsNot Nothing Then
                        For Each instance As String In rk.GetSubKeyNames
                            ' A subkey that cannot be opened leaves rkVersion as Nothing. GetValue
                            ' then throws, and Continue For skips that version.
                            Using rkVersion As RegistryKey = rk.OpenSubKey(instance, False)
                                Try
                                    Dim parentInstance As String = rkVersion.GetValue("ParentInstance", "").ToString
                                    dbVersions.Add(instance)
                                    rkVersion.Close()
                                Catch ex As Exception
                                    Continue For
                                End Try
                            End Using
                        Next
                    End If
                End Using
            End Using
            Return dbVersions
        Catch ex As Exception
            Return Nothing
        Finally
            ExitMethod2(DebugMode.Normal, "")
        End Try
    End Function

    ''' <summary>Gets a list of the local SQL DB versions installed on this machine</summary>
    ''' <returns>A list describing each instance on this machine.  Each item in the list represents one instance starting with the 
    '''          version number (e.g. 12.0) and then details of the instance</returns>
    ''' <remarks>A typical item looks like:
    ''' Name                 12.0
    ''' Version              12.1.2048.0
    ''' OwnedByInstance      No
    ''' StartOptions         Manual
    ''' DtcLogging           NAState
    ''' DtcMaxQueryInflight  1
    ''' </remarks>
    Friend Function GetLocalDBInstances() As List(Of String)
        EnterMethod2(DebugMode.Normal, "")
        Try
            Using proc As New Process
                With proc.StartInfo
                    .UseShellExecute = False
                    .RedirectStandardOutput = True
                    .FileName = "cmd.exe"
                    .Arguments = "/C sqllocaldb info"
                    .CreateNoWindow = True
                    .WindowStyle = ProcessWindowStyle.Hidden
                End With
                proc.Start()
                ' Output is read to the end before WaitForExit. Waiting first could block forever
                ' if the child filled the redirected output pipe.
                Dim s As String = proc.StandardOutput.ReadToEnd
                proc.WaitForExit()
                If s Is Nothing OrElse s.Trim.Length = 0 OrElse s.Contains("not recognized") Then
                    ExitMethod2(DebugMode.Normal, "no results")
                    Return Nothing
                End If
                ' Output is split on Environment.NewLine. Blank lines between entries are dropped,
                ' and the remaining lines keep their spacing.
                Dim instances As String() = s.Split(New String() {Environment.NewLine}, StringSplitOptions.None)
                Dim instanceList As New List(Of String)
                For Each item In instances
                    If item.Trim().Length > 0 Then
                        instanceList.Add(item)
                    End If
                Next
                Return instanceList
            End Using
        Catch ex As Exception
            Return Nothing
        Finally
            ExitMethod2(DebugMode.Normal, "")
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection from connectionString, delegates to the connection overload, and
    ''' closes the connection when done. An open failure is reported and returns False.
    ''' </summary>
    Friend Async Function SetDatabaseLastAccessedAsync(connectionString As String, subType As Integer, lastAccessedUtc As Date, lastAccessedSoftware As String, silentMode As Boolean) As Task(Of Boolean)
        Try
            Using cn As New SqlConnection(connectionString)
                Await cn.OpenAsync()
                Return Await SetDatabaseLastAccessedAsync(cn, subType, lastAccessedUtc, lastAccessedSoftware, silentMode)
            End Using
        Catch ex As Exception
            ReportError(Nothing, $"updating the Database Last Accessed {lastAccessedUtc.ToString} (UTC) (sub type {subType}) for the connection '{connectionString}'", ex, silentMode, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the last-access time, converted to UTC, and the software name to every DescriptionV5
    ''' row with that SubType. It returns True even when no row matches; only an exception gives
    ''' False, after a report.
    ''' </summary>
    Friend Async Function SetDatabaseLastAccessedAsync(databaseConnection As SqlConnection, subType As Integer, lastAccessedUtc As Date, lastAccessedSoftware As String, silentMode As Boolean) As Task(Of Boolean)
        If databaseConnection Is Nothing Then
            Return False
        End If
        Try
            Using cmd As New SqlCommand("UPDATE DescriptionV5 
                                                   SET [LastAccessedDateUtc]=@LastAccessedDateUtc, [LastAccessedSoftware]=@LastAccessedSoftware
                                                   WHERE [SubType]=@SubType", databaseConnection)
                With cmd.Parameters
                    .Add("@SubType", SqlDbType.Int).Value = subType
                    .Add("@LastAccessedDateUtc", SqlDbType.DateTime).Value = lastAccessedUtc.ToUniversalTime
                    .Add("@LastAccessedSoftware", SqlDbType.NVarChar).Value = lastAccessedSoftware
                End With
                Await cmd.ExecuteNonQueryAsync()
                Return True
            End Using
        Catch ex As Exception
            ReportError(Nothing, $"updating the Database Last Accessed {lastAccessedUtc.ToString} (UTC) (sub type {subType}) for the connection '{databaseConnection.ConnectionString}'", ex, silentMode, False)
            Return False
        End Try
    End Function

    ''' <summary>Retries an execute query in event of a deadlock condition</summary>
    ''' <param name="command">The command to be executed</param>
    ''' <returns>The number of rows effected</returns>
    ''' <remarks></remarks>
    Friend Async Function ExecuteNonQueryRetryAsync(command As SqlCommand, Optional retryCount As Integer = 5, Optional retryIntervalMs As Integer = 250) As Task(Of Integer)
        Do
            Try
                Return Await command.ExecuteNonQueryAsync
            Catch ex As SqlException
                If ex.Number <> 1205 Then
                    Append($"Command.ExecuteNonQuery ('{command.CommandText}') Failed with SQL exception {ex.Message}", DebugMode.Normal, DebugIndent.None)
                    Throw
                End If
                Append($"Command.ExecuteNonQuery ('{command.CommandText}') Failed with deadlock exception, retrycount={retryCount.ToString}", DebugMode.Normal, DebugIndent.None)
                retryCount -= 1
                If retryCount < 0 Then
                    Throw
                End If
            Catch ex As Exception
                Append($"Command.ExecuteNonQuery ('{command.CommandText}') Failed with exception {ex.Message}", DebugMode.Normal, DebugIndent.None)
                Throw
            End Try
            Await Task.Delay(retryIntervalMs)
        Loop While retryCount >= 0
        Return -1
    End Function

    ''' <summary>Retries an execute query in event of a deadlock condition</summary>
    ''' <param name="command">The command to be executed</param>
    ''' <returns>The value returned from the command.ExecuteScalar method</returns>
    ''' <remarks></remarks>
    Friend Async Function ExecuteScalarRetryAsync(command As SqlCommand, Optional retryCount As Integer = 5, Optional retryIntervalMs As Integer = 250) As Task(Of Object)
        Do
            Try
                Return Await command.ExecuteScalarAsync
            Catch ex As SqlException
                If ex.Number <> 1205 Then
                    Throw
                End If
                Append($"Command.ExecuteScalarRetryAsync ('{command.CommandText}') Failed with deadlock error, retrycount={retryCount.ToString}", DebugMode.Normal, DebugIndent.None)
                retryCount -= 1
                If retryCount < 0 Then
                    Throw
                End If
                System.Threading.Thread.Sleep(retryIntervalMs)
            Catch ex As Exception
                Throw
            End Try
        Loop While retryCount >= 0
        Return -1
    End Function

    ''' <summary>Retries an execute reader in event of a deadlock condition</summary>
    ''' <param name="command">The command to be executed</param>
    ''' <returns>The SqlDataReader returned from the command.ExecuteScalar method</returns>
    ''' <remarks></remarks>
    Friend Async Function ExecuteReaderRetryAsync(command As SqlCommand, Optional retryCount As Integer = 5, Optional retryIntervalMs As Integer = 250) As Task(Of SqlDataReader)
        Return Await ExecuteReaderRetryAsync(command, Nothing, retryCount, retryIntervalMs)
    End Function

    ''' <summary>Retries an execute reader in event of a deadlock condition</summary>
    ''' <param name="command">The command to be executed</param>
    ''' <param name="cancellationToken">An optional token used to cancel the command</param>
    ''' <param name="retryCount">The number of times the command should be retried before an exception is thrown</param>
    ''' <returns>The SqlDataReader returned from the command.ExecuteScalar method</returns>
    ''' <remarks></remarks>
    Friend Async Function ExecuteReaderRetryAsync(command As SqlCommand, cancellationToken As CancellationToken?, Optional retryCount As Integer = 5, Optional retryIntervalMs As Integer = 250) As Task(Of SqlDataReader)
        Do
            Try
                ' HasValue selects the overload that takes the token; without a value,
                ' ExecuteReaderAsync runs with no token.
                If cancellationToken.HasValue Then
                    Return Await command.ExecuteReaderAsync(cancellationToken.Value)
                Else
                    Return Await command.ExecuteReaderAsync()
                End If
            Catch ex2 As TaskCanceledException
                Throw
            Catch ex As SqlException
                If ex.Number <> 1205 Then
                    Throw
                End If
                Append($"Command.ExecuteReaderRetryAsync ('{command.CommandText}') Failed with deadlock error, retrycount={retryCount.ToString}", DebugMode.Normal, DebugIndent.None)
                retryCount -= 1
                If retryCount < 0 Then
                    Throw
                End If
                System.Threading.Thread.Sleep(retryIntervalMs)
            Catch ex As Exception
                Throw
            End Try
        Loop While retryCount >= 0
        Return Nothing
    End Function

End Module
