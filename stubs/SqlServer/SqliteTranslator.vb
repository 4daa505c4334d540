' Stands in for Microsoft SQL Server on this machine: turns one parsed T-SQL statement into SQLite
' text. The statement's own tokens are kept; only the nodes listed in Collector are rewritten
' (names, TOP, CONVERT/CAST, the date functions, ISNULL, SCOPE_IDENTITY, @@ variables, ORDER BY
' names bound to the select list, datetime values put in the stored form).
Public Class SqliteTranslator
    Private ReadOnly mSession As TSqlSession
    Private ReadOnly mTokens As IList(Of TSqlParserToken)
    Private ReadOnly mSpecial As New Dictionary(Of Integer, List(Of TSqlFragment))
    Private ReadOnly mActive As New HashSet(Of TSqlFragment)
    Private ReadOnly mReplace As New Dictionary(Of TSqlFragment, String)
    Private ReadOnly mWrap As New HashSet(Of TSqlFragment)
    ''' <summary>Table names and aliases of the statement, to the SQLite name.</summary>
    Private ReadOnly mTables As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public ReadOnly UsedVariables As New List(Of String)

    Public Sub New(fragment As TSqlFragment, session As TSqlSession)
        mSession = session
        mTokens = fragment.ScriptTokenStream
        Dim c As New Collector(Me)
        fragment.Accept(c)
        c.Finish()
    End Sub

    Private Sub Add(node As TSqlFragment)
        If node Is Nothing OrElse node.FirstTokenIndex < 0 Then Return
        Dim list As List(Of TSqlFragment) = Nothing
        If Not mSpecial.TryGetValue(node.FirstTokenIndex, list) Then
            list = New List(Of TSqlFragment)
            mSpecial(node.FirstTokenIndex) = list
        End If
        list.Add(node)
    End Sub

    Public Function Render(fragment As TSqlFragment) As String
        ' ScriptDom starts an EXISTS predicate at its subquery.
        If TypeOf fragment Is ExistsPredicate AndAlso mTokens(fragment.FirstTokenIndex).TokenType <> TSqlTokenType.Exists Then Return "EXISTS " & RenderRange(fragment.FirstTokenIndex, fragment.LastTokenIndex)
        Return RenderRange(fragment.FirstTokenIndex, fragment.LastTokenIndex)
    End Function

    Private Function RenderRange(first As Integer, last As Integer) As String
        Dim sb As New StringBuilder()
        Dim i = first
        While i <= last
            Dim node As TSqlFragment = Nothing
            Dim list As List(Of TSqlFragment) = Nothing
            If mSpecial.TryGetValue(i, list) Then
                node = list.Where(Function(n) n.LastTokenIndex <= last AndAlso Not mActive.Contains(n)).OrderByDescending(Function(n) n.LastTokenIndex).FirstOrDefault()
            End If
            If node IsNot Nothing Then
                mActive.Add(node)
                sb.Append(" ").Append(Custom(node)).Append(" ")
                mActive.Remove(node)
                i = node.LastTokenIndex + 1
                Continue While
            End If
            Dim t = mTokens(i)
            Select Case t.TokenType
                Case TSqlTokenType.UnicodeStringLiteral : sb.Append(t.Text.Substring(1))
                Case TSqlTokenType.Variable
                    UsedVariables.Add(t.Text)
                    sb.Append(t.Text)
                Case Else : sb.Append(t.Text)
            End Select
            i += 1
        End While
        Return sb.ToString()
    End Function

    Private Function Custom(node As TSqlFragment) As String
        Dim replaced As String = Nothing
        If mReplace.TryGetValue(node, replaced) Then Return replaced
        If mWrap.Contains(node) Then Return "t_dt2(" & Render(node) & ")"
        Select Case True
            Case TypeOf node Is NamedTableReference
                Dim n = DirectCast(node, NamedTableReference)
                Return mSession.MapTable(n.SchemaObject) & If(n.Alias IsNot Nothing, " AS [" & n.Alias.Value & "]", "")
            Case TypeOf node Is QuerySpecification
                Dim q = DirectCast(node, QuerySpecification)
                Dim top = q.TopRowFilter
                Return RenderRange(q.FirstTokenIndex, top.FirstTokenIndex - 1) & " " & RenderRange(top.LastTokenIndex + 1, q.LastTokenIndex) & " LIMIT " & Render(top.Expression)
            Case TypeOf node Is ConvertCall
                Dim c = DirectCast(node, ConvertCall)
                Return ConvertTo(c.DataType, Render(c.Parameter))
            Case TypeOf node Is CastCall
                Dim c = DirectCast(node, CastCall)
                Return ConvertTo(c.DataType, Render(c.Parameter))
            Case TypeOf node Is GlobalVariableExpression
                Select Case DirectCast(node, GlobalVariableExpression).Name.ToUpperInvariant()
                    Case "@@DATEFIRST" : Return mSession.DateFirst.ToString()
                    Case "@@ROWCOUNT" : Return mSession.RowCount.ToString()
                    Case "@@IDENTITY" : Return Literal(mSession.LastIdentity)
                    ' @@TRANCOUNT is only ever 1 or 0 here, because a nested BEGIN TRANSACTION is
                    ' not counted. SQL Server reports the nesting depth.
                    Case "@@TRANCOUNT" : Return If(mSession.InTransaction, "1", "0")
                    ' This is a fixed text. SQL Server reports its own edition and build here.
                    Case "@@VERSION" : Return "'Microsoft SQL Server 2019 (stand-in over SQLite)'"
                    ' Every session reports the same @@SPID, whereas SQL Server gives each session
                    ' its own id.
                    Case "@@SPID" : Return "51"
                    ' Any other @@ variable, such as @@ERROR or @@SERVERNAME, gives NULL here,
                    ' whereas SQL Server gives its value.
                    Case Else : Return "NULL"
                End Select
            Case TypeOf node Is LeftFunctionCall
                Dim f = DirectCast(node, LeftFunctionCall)
                Return "substr(" & Render(f.Parameters(0)) & ", 1, " & Render(f.Parameters(1)) & ")"
            Case TypeOf node Is RightFunctionCall
                Dim f = DirectCast(node, RightFunctionCall)
                Return "substr(" & Render(f.Parameters(0)) & ", -(" & Render(f.Parameters(1)) & "))"
            Case Else
                Return FunctionSql(DirectCast(node, FunctionCall))
        End Select
    End Function

    Private Function FunctionSql(f As FunctionCall) As String
        Dim args = f.Parameters.Select(Function(p) Render(p)).ToList()
        Dim part = Function() "'" & mTokens(f.Parameters(0).FirstTokenIndex).Text.Trim("["c, "]"c).ToLowerInvariant() & "'"
        Select Case f.FunctionName.Value.ToUpperInvariant()
            Case "ISNULL" : Return "ifnull(" & String.Join(", ", args) & ")"
            ' SCOPE_IDENTITY and @@IDENTITY give the same value here, the session's last inserted
            ' rowid. SQL Server limits SCOPE_IDENTITY to the current scope.
            Case "SCOPE_IDENTITY" : Return Literal(mSession.LastIdentity)
            Case "SYSUTCDATETIME", "GETUTCDATE" : Return Literal(Date.UtcNow)
            Case "SYSDATETIME", "GETDATE" : Return Literal(Date.Now)
            Case "DATEADD" : Return $"t_dateadd({part()}, {args(1)}, {args(2)})"
            Case "DATEDIFF" : Return $"t_datediff({part()}, {args(1)}, {args(2)})"
            Case "DATEPART" : Return $"t_datepart({part()}, {args(1)}, {mSession.DateFirst})"
            Case "YEAR", "MONTH", "DAY" : Return $"t_datepart('{f.FunctionName.Value.ToLowerInvariant()}', {args(0)}, 7)"
            Case "LEN" : Return "length(rtrim(" & args(0) & "))"
            Case "DB_ID" : Return If(args.Count = 0, mSession.CurrentDatabaseId.ToString(), $"(SELECT database_id FROM sys_databases WHERE name = {args(0)})")
            ' SUSER_SNAME() with no argument always gives 'sa', whatever the login. SQL Server
            ' gives the current login's name.
            Case "SUSER_SNAME", "SUSER_NAME" : Return If(args.Count = 0, "'sa'", $"(SELECT name FROM sys_server_principals WHERE sid = {args(0)})")
            Case "OBJECT_ID" : Return $"(SELECT object_id FROM sys_tables WHERE name = t_objname({args(0)}))"
            Case "COUNT_BIG" : Return "count(" & If(args.Count = 0, "*", String.Join(", ", args)) & ")"
            Case Else : Return RenderRange(f.FirstTokenIndex, f.LastTokenIndex)
        End Select
    End Function

    Private Shared Function ConvertTo(type As DataTypeReference, inner As String) As String
        Select Case type.Name.BaseIdentifier.Value.ToLowerInvariant()
            Case "datetime2", "datetime", "smalldatetime", "datetimeoffset" : Return "t_dt2(" & inner & ")"
            Case "date" : Return "t_date(" & inner & ")"
            Case "time" : Return "t_time(" & inner & ")"
            ' BIT is cast as a plain integer, so CAST(5 AS bit) stays 5 here, where SQL Server
            ' gives 1. No range check is made for tinyint or smallint either, whereas SQL Server
            ' raises an overflow error.
            Case "int", "bigint", "smallint", "tinyint", "bit" : Return "CAST(" & inner & " AS INTEGER)"
            ' decimal, numeric and money become SQLite REAL, a binary floating-point value. Their
            ' precision and scale are not kept exact as SQL Server keeps them.
            Case "real", "float", "decimal", "numeric", "money" : Return "CAST(" & inner & " AS REAL)"
            ' Lengths such as varchar(3) are ignored, so the text is not cut to that length as SQL
            ' Server would cut it.
            Case Else : Return "CAST(" & inner & " AS TEXT)"
        End Select
    End Function

    Private Shared Function Literal(v As Object) As String
        v = SqliteFunctions.ToSqlite(v)
        If v Is Nothing OrElse IsDBNull(v) Then Return "NULL"
        If TypeOf v Is String Then Return "'" & CStr(v).Replace("'", "''") & "'"
        Return Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
    End Function

    ' ---- types of result columns ----

    Private Function ColumnTypeOf(c As ColumnReferenceExpression) As String
        If c.MultiPartIdentifier Is Nothing Then Return Nothing
        Dim ids = c.MultiPartIdentifier.Identifiers
        Dim column = ids.Last().Value
        Dim candidates As IEnumerable(Of String) = mTables.Values.Distinct()
        If ids.Count > 1 Then
            Dim table As String = Nothing
            If Not mTables.TryGetValue(ids(ids.Count - 2).Value, table) Then Return Nothing
            candidates = {table}
        End If
        For Each table In candidates
            Dim type = mSession.ColumnType(table, column)
            If type IsNot Nothing Then Return SqliteFunctions.TSqlTypeOf(type)
        Next
        Return Nothing
    End Function

    Private Function TypeOfExpression(e As ScalarExpression) As String
        Select Case True
            Case e Is Nothing : Return Nothing
            Case TypeOf e Is ColumnReferenceExpression : Return ColumnTypeOf(DirectCast(e, ColumnReferenceExpression))
            Case TypeOf e Is ParenthesisExpression : Return TypeOfExpression(DirectCast(e, ParenthesisExpression).Expression)
            Case TypeOf e Is ConvertCall : Return SqliteFunctions.TSqlTypeOf(DirectCast(e, ConvertCall).DataType.Name.BaseIdentifier.Value)
            Case TypeOf e Is CastCall : Return SqliteFunctions.TSqlTypeOf(DirectCast(e, CastCall).DataType.Name.BaseIdentifier.Value)
            Case TypeOf e Is IntegerLiteral : Return "int"
            Case TypeOf e Is VariableReference
                Dim v = mSession.VariableValue(DirectCast(e, VariableReference).Name)
                Return If(TypeOf v Is Date, "datetime", If(TypeOf v Is Boolean, "bit", If(TypeOf v Is Decimal, "numeric", Nothing)))
            Case TypeOf e Is StringLiteral : Return "nvarchar"
            Case TypeOf e Is GlobalVariableExpression : Return "int"
            Case TypeOf e Is CoalesceExpression : Return TypeOfExpression(DirectCast(e, CoalesceExpression).Expressions(0))
            Case TypeOf e Is SearchedCaseExpression : Return TypeOfExpression(DirectCast(e, SearchedCaseExpression).WhenClauses(0).ThenExpression)
            Case TypeOf e Is SimpleCaseExpression : Return TypeOfExpression(DirectCast(e, SimpleCaseExpression).WhenClauses(0).ThenExpression)
            Case TypeOf e Is UnaryExpression : Return TypeOfExpression(DirectCast(e, UnaryExpression).Expression)
            Case TypeOf e Is BinaryExpression : Return TypeOfExpression(DirectCast(e, BinaryExpression).FirstExpression)
            Case TypeOf e Is ScalarSubquery
                Dim q = FirstSpecification(DirectCast(e, ScalarSubquery).QueryExpression)
                Dim s = TryCast(q?.SelectElements.FirstOrDefault(), SelectScalarExpression)
                Return If(s Is Nothing, Nothing, TypeOfExpression(s.Expression))
            Case TypeOf e Is FunctionCall
                Dim f = DirectCast(e, FunctionCall)
                Select Case f.FunctionName.Value.ToUpperInvariant()
                    Case "MIN", "MAX", "ISNULL", "SUM" : Return TypeOfExpression(TryCast(f.Parameters.FirstOrDefault(), ScalarExpression))
                    Case "COUNT", "DATEDIFF", "DATEPART", "LEN", "DB_ID", "OBJECT_ID", "YEAR", "MONTH", "DAY" : Return "int"
                    Case "COUNT_BIG" : Return "bigint"
                    Case "SCOPE_IDENTITY" : Return "numeric"
                    Case "SYSUTCDATETIME", "SYSDATETIME" : Return "datetime2"
                    Case "GETDATE", "GETUTCDATE" : Return "datetime"
                    Case "DATEADD"
                        Dim t = TypeOfExpression(f.Parameters(2))
                        Return If(SqliteFunctions.IsDate(t), t, "datetime")
                    Case "SUSER_SNAME", "SUSER_NAME" : Return "nvarchar"
                End Select
        End Select
        Return Nothing
    End Function

    Private Shared Function FirstSpecification(q As QueryExpression) As QuerySpecification
        While TypeOf q Is BinaryQueryExpression
            q = DirectCast(q, BinaryQueryExpression).FirstQueryExpression
        End While
        If TypeOf q Is QueryParenthesisExpression Then Return FirstSpecification(DirectCast(q, QueryParenthesisExpression).QueryExpression)
        Return TryCast(q, QuerySpecification)
    End Function

    ''' <summary>Name and T-SQL type of each result column, where the select list tells them (Nothing where SQLite's own answer stands).</summary>
    Public Function ResultHints(s As SelectStatement, count As Integer) As (Name As String, Type As String)()
        Dim result(count - 1) As (Name As String, Type As String)
        Dim q = FirstSpecification(s.QueryExpression)
        If q Is Nothing OrElse q.SelectElements.Count <> count OrElse q.SelectElements.Any(Function(e) Not TypeOf e Is SelectScalarExpression) Then Return result
        For i = 0 To count - 1
            Dim e = DirectCast(q.SelectElements(i), SelectScalarExpression)
            Dim name = e.ColumnName?.Value
            If name Is Nothing AndAlso Not TypeOf e.Expression Is ColumnReferenceExpression Then name = ""
            result(i) = (name, TypeOfExpression(e.Expression))
        Next
        Return result
    End Function

    Private Function IsDateColumn(e As ScalarExpression) As Boolean
        Return TypeOf e Is ColumnReferenceExpression AndAlso SqliteFunctions.IsDate(ColumnTypeOf(DirectCast(e, ColumnReferenceExpression)))
    End Function

    ''' <summary>Values compared with, or stored in, a datetime column are put in the stored text form.</summary>
    Private Sub WrapDate(e As ScalarExpression)
        If e Is Nothing OrElse TypeOf e Is ColumnReferenceExpression OrElse TypeOf e Is ConvertCall OrElse TypeOf e Is CastCall OrElse TypeOf e Is NullLiteral Then Return
        If TypeOf e Is FunctionCall AndAlso Not TypeOf e Is LeftFunctionCall Then Return
        mWrap.Add(e)
        Add(e)
    End Sub

    ''' <summary>Finds the nodes to rewrite; table names first, so that column types can be looked up.</summary>
    Private Class Collector
        Inherits TSqlFragmentVisitor
        Private ReadOnly t As SqliteTranslator
        Private ReadOnly mDeferred As New List(Of Action)

        Public Sub New(translator As SqliteTranslator)
            t = translator
        End Sub

        Public Overrides Sub Visit(node As NamedTableReference)
            Dim mapped = t.mSession.MapTable(node.SchemaObject)
            t.mTables(node.SchemaObject.BaseIdentifier.Value) = mapped
            If node.Alias IsNot Nothing Then t.mTables(node.Alias.Value) = mapped
            t.Add(node)
        End Sub

        Public Overrides Sub Visit(node As FunctionCall)
            t.Add(node)
        End Sub

        Public Overrides Sub Visit(node As LeftFunctionCall)
            t.Add(node)
        End Sub

        Public Overrides Sub Visit(node As RightFunctionCall)
            t.Add(node)
        End Sub

        Public Overrides Sub Visit(node As ConvertCall)
            t.Add(node)
        End Sub

        Public Overrides Sub Visit(node As CastCall)
            t.Add(node)
        End Sub

        Public Overrides Sub Visit(node As GlobalVariableExpression)
            t.Add(node)
        End Sub

        Public Overrides Sub Visit(node As QuerySpecification)
            If node.TopRowFilter IsNot Nothing Then t.Add(node)
            If node.OrderByClause Is Nothing OrElse node.SelectElements.Any(Function(e) Not TypeOf e Is SelectScalarExpression) Then Return
            ' ORDER BY binds a bare name to the select list first, as SQL Server does.
            For Each o In node.OrderByClause.OrderByElements
                Dim c = TryCast(o.Expression, ColumnReferenceExpression)
                If c Is Nothing OrElse c.MultiPartIdentifier Is Nothing OrElse c.MultiPartIdentifier.Count <> 1 Then Continue For
                Dim name = c.MultiPartIdentifier.Identifiers(0).Value
                For i = 0 To node.SelectElements.Count - 1
                    Dim e = DirectCast(node.SelectElements(i), SelectScalarExpression)
                    Dim ref = TryCast(e.Expression, ColumnReferenceExpression)
                    Dim outName = If(e.ColumnName?.Value, ref?.MultiPartIdentifier?.Identifiers.Last().Value)
                    If String.Equals(outName, name, StringComparison.OrdinalIgnoreCase) Then
                        t.mReplace(c) = (i + 1).ToString()
                        t.Add(c)
                        Exit For
                    End If
                Next
            Next
        End Sub

        Public Overrides Sub Visit(node As BooleanComparisonExpression)
            mDeferred.Add(Sub()
                              If t.IsDateColumn(node.FirstExpression) Then t.WrapDate(node.SecondExpression)
                              If t.IsDateColumn(node.SecondExpression) Then t.WrapDate(node.FirstExpression)
                          End Sub)
        End Sub

        Public Overrides Sub Visit(node As BooleanTernaryExpression)
            mDeferred.Add(Sub()
                              If t.IsDateColumn(node.FirstExpression) Then
                                  t.WrapDate(node.SecondExpression)
                                  t.WrapDate(node.ThirdExpression)
                              ElseIf t.IsDateColumn(node.SecondExpression) OrElse t.IsDateColumn(node.ThirdExpression) Then
                                  t.WrapDate(node.FirstExpression)
                              End If
                          End Sub)
        End Sub

        Public Overrides Sub Visit(node As InsertSpecification)
            mDeferred.Add(Sub()
                              Dim target = TryCast(node.Target, NamedTableReference)
                              Dim values = TryCast(node.InsertSource, ValuesInsertSource)
                              If target Is Nothing OrElse values Is Nothing OrElse node.Columns.Count = 0 Then Return
                              Dim table = t.mSession.MapTable(target.SchemaObject)
                              For i = 0 To node.Columns.Count - 1
                                  If Not SqliteFunctions.IsDate(SqliteFunctions.TSqlTypeOf(t.mSession.ColumnType(table, node.Columns(i).MultiPartIdentifier.Identifiers.Last().Value))) Then Continue For
                                  For Each row In values.RowValues
                                      If i < row.ColumnValues.Count Then t.WrapDate(row.ColumnValues(i))
                                  Next
                              Next
                          End Sub)
        End Sub

        Public Overrides Sub Visit(node As AssignmentSetClause)
            mDeferred.Add(Sub()
                              If node.Column IsNot Nothing AndAlso t.IsDateColumn(node.Column) Then t.WrapDate(node.NewValue)
                          End Sub)
        End Sub

        ''' <summary>Runs the checks that need the statement's tables once the whole tree is seen.</summary>
        Public Sub Finish()
            For Each a In mDeferred
                a()
            Next
        End Sub
    End Class
End Class
