' Stands in for Microsoft SQL Server on this machine: SQL Server's types over SQLite. Dates are
' stored as text "yyyy-MM-dd HH:mm:ss.fffffff" (DATETIME2's 100 ns), and the T-SQL date
' functions are SQLite functions over that text. ResultColumn writes result sets in TDS types.
Imports System.Globalization

Public Module SqliteFunctions
    Public Const DateFormat As String = "yyyy-MM-dd HH:mm:ss.fffffff"
    Private sRegistered As Boolean

    Public Sub Register()
        If sRegistered Then Return
        sRegistered = True
        For Each t In {GetType(Dt2Function), GetType(DateFunction), GetType(TimeFunction), GetType(DateAddFunction), GetType(DateDiffFunction), GetType(DatePartFunction), GetType(ObjectNameFunction)}
            SqliteFunction.RegisterFunction(t)
        Next
    End Sub

    ''' <summary>A value as it is bound to SQLite: dates as stored text, Boolean as 0/1.</summary>
    Public Function ToSqlite(v As Object) As Object
        Select Case True
            Case v Is Nothing : Return DBNull.Value
            Case TypeOf v Is Date : Return CDate(v).ToString(DateFormat, CultureInfo.InvariantCulture)
            Case TypeOf v Is Boolean : Return If(CBool(v), 1L, 0L)
            Case TypeOf v Is TimeSpan : Return CType(v, TimeSpan).ToString("hh\:mm\:ss\.fffffff", CultureInfo.InvariantCulture)
            ' Decimals that have a fraction are stored as Double here. They keep only double
            ' precision, unlike SQL Server's exact decimal.
            Case TypeOf v Is Decimal : Return If(Decimal.Truncate(CDec(v)) = CDec(v) AndAlso Math.Abs(CDec(v)) < Long.MaxValue, CObj(CLng(v)), CDbl(v))
            Case TypeOf v Is Integer OrElse TypeOf v Is Short OrElse TypeOf v Is Byte : Return Convert.ToInt64(v)
            Case TypeOf v Is Single : Return CDbl(CSng(v))
            Case Else : Return v
        End Select
    End Function

    Public Function ParseDate(v As Object) As Date?
        Select Case True
            Case v Is Nothing OrElse IsDBNull(v) : Return Nothing
            Case TypeOf v Is Date : Return CDate(v)
            Case TypeOf v Is Long OrElse TypeOf v Is Integer OrElse TypeOf v Is Double : Return New Date(1900, 1, 1).AddDays(Convert.ToDouble(v))
        End Select
        Dim s = Convert.ToString(v, CultureInfo.InvariantCulture).Trim()
        Dim d As Date
        If Date.TryParseExact(s, {"HH:mm:ss", "HH:mm:ss.FFFFFFF", "HH:mm"}, CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, d) Then Return New Date(1900, 1, 1).Add(d.TimeOfDay)
        If Date.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces Or DateTimeStyles.RoundtripKind, d) Then Return d
        Throw New TSqlException(241, "Conversion failed when converting date and/or time from character string.")
    End Function

    Public Function IsDate(type As String) As Boolean
        Return type IsNot Nothing AndAlso {"datetime", "datetime2", "smalldatetime", "date", "datetimeoffset"}.Contains(type)
    End Function

    Public Function IsText(type As String) As Boolean
        Dim t = type.ToUpperInvariant()
        Return t.Contains("CHAR") OrElse t.Contains("TEXT") OrElse t = "SYSNAME"
    End Function

    ''' <summary>The bare T-SQL type name (lower case) for a declared type; Nothing when unknown.</summary>
    Public Function TSqlTypeOf(declared As String) As String
        If String.IsNullOrEmpty(declared) Then Return Nothing
        Dim t = declared.Replace("[", "").Replace("]", "").Trim().ToLowerInvariant()
        If t.Contains("(") Then t = t.Substring(0, t.IndexOf("(")).Trim()
        Select Case t
            Case "integer" : Return "int"
            ' Here char, varchar, text, ntext, uniqueidentifier and xml all become nvarchar. Their
            ' result columns then carry nvarchar metadata, where SQL Server sends each column's
            ' own type.
            Case "text", "ntext", "varchar", "nchar", "char", "sysname", "uniqueidentifier", "xml" : Return "nvarchar"
            Case "double" : Return "float"
            Case "blob", "binary", "image" : Return "varbinary"
            Case "int", "bigint", "smallint", "tinyint", "bit", "real", "float", "decimal", "numeric", "money", "datetime", "datetime2",
                 "smalldatetime", "date", "time", "datetimeoffset", "nvarchar", "varbinary"
                Return t
            Case Else : Return Nothing
        End Select
    End Function

    ''' <summary>The declared type kept in SQLite, e.g. NVARCHAR(50): SQLite takes its affinity from it and the stand-in its result type.</summary>
    Public Function TypeText(type As DataTypeReference) As String
        Dim name = type.Name.BaseIdentifier.Value.ToUpperInvariant()
        Dim p = TryCast(type, ParameterizedDataTypeReference)
        If p IsNot Nothing AndAlso p.Parameters.Count > 0 Then name &= "(" & String.Join(",", p.Parameters.Select(Function(l) l.Value.ToUpperInvariant())) & ")"
        Return name
    End Function

    Private Function Part(p As Object) As String
        Select Case CStr(p).ToLowerInvariant()
            Case "year", "yy", "yyyy" : Return "year"
            Case "quarter", "qq", "q" : Return "quarter"
            Case "month", "mm", "m" : Return "month"
            Case "dayofyear", "dy", "y" : Return "dayofyear"
            Case "day", "dd", "d" : Return "day"
            Case "week", "wk", "ww" : Return "week"
            Case "weekday", "dw", "w" : Return "weekday"
            Case "hour", "hh" : Return "hour"
            Case "minute", "mi", "n" : Return "minute"
            Case "second", "ss", "s" : Return "second"
            Case "millisecond", "ms" : Return "millisecond"
            Case "microsecond", "mcs" : Return "microsecond"
            Case "nanosecond", "ns" : Return "nanosecond"
            ' Here iso_week (isowk, isoww) and tzoffset (tz) fail with error 155, though SQL
            ' Server's DATEPART accepts them.
            Case Else : Throw New TSqlException(155, $"'{p}' is not a recognized datepart option.")
        End Select
    End Function

    Private Function Text(d As Date?) As Object
        If d Is Nothing Then Return DBNull.Value
        Return d.Value.ToString(DateFormat, CultureInfo.InvariantCulture)
    End Function

    ' The table part of a name such as [dbo].[Description], for OBJECT_ID.
    <SqliteFunction(Name:="t_objname", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Public Class ObjectNameFunction
        Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            If IsDBNull(args(0)) Then Return DBNull.Value
            Return CStr(args(0)).Split("."c).Last().Trim("["c, "]"c, ChrW(34))
        End Function
    End Class

    <SqliteFunction(Name:="t_dt2", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Public Class Dt2Function
        Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            Return Text(ParseDate(args(0)))
        End Function
    End Class

    <SqliteFunction(Name:="t_date", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Public Class DateFunction
        Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            Dim d = ParseDate(args(0))
            Return If(d Is Nothing, CObj(DBNull.Value), d.Value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture))
        End Function
    End Class

    <SqliteFunction(Name:="t_time", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Public Class TimeFunction
        Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            Dim d = ParseDate(args(0))
            Return If(d Is Nothing, CObj(DBNull.Value), d.Value.ToString("HH:mm:ss.fffffff", CultureInfo.InvariantCulture))
        End Function
    End Class

    <SqliteFunction(Name:="t_dateadd", Arguments:=3, FuncType:=FunctionType.Scalar)>
    Public Class DateAddFunction
        Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            Dim d = ParseDate(args(2))
            If d Is Nothing OrElse IsDBNull(args(1)) Then Return DBNull.Value
            Dim n = Convert.ToInt64(args(1), CultureInfo.InvariantCulture)
            Dim v = d.Value
            Select Case Part(args(0))
                Case "year" : v = v.AddYears(CInt(n))
                Case "quarter" : v = v.AddMonths(CInt(n * 3))
                Case "month" : v = v.AddMonths(CInt(n))
                Case "day", "dayofyear", "weekday" : v = v.AddDays(n)
                Case "week" : v = v.AddDays(n * 7)
                Case "hour" : v = v.AddHours(n)
                Case "minute" : v = v.AddMinutes(n)
                Case "second" : v = v.AddSeconds(n)
                Case "millisecond" : v = v.AddMilliseconds(n)
                Case "microsecond" : v = v.AddTicks(n * 10)
                Case Else : v = v.AddTicks(n \ 100)
            End Select
            Return Text(v)
        End Function
    End Class

    <SqliteFunction(Name:="t_datediff", Arguments:=3, FuncType:=FunctionType.Scalar)>
    Public Class DateDiffFunction
        Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            Dim a = ParseDate(args(1)), b = ParseDate(args(2))
            If a Is Nothing OrElse b Is Nothing Then Return DBNull.Value
            ' Results are Long, so no overflow error is raised where SQL Server's int-returning
            ' DATEDIFF fails. For example, a difference in seconds over about 68 years overflows
            ' int.
            Dim x = a.Value, y = b.Value
            ' The number of boundaries crossed, as SQL Server counts them.
            Select Case Part(args(0))
                Case "year" : Return CLng(y.Year - x.Year)
                Case "quarter" : Return CLng((y.Year - x.Year) * 4 + (y.Month - 1) \ 3 - (x.Month - 1) \ 3)
                Case "month" : Return CLng((y.Year - x.Year) * 12 + y.Month - x.Month)
                Case "day", "dayofyear", "weekday" : Return CLng((y.Date - x.Date).TotalDays)
                Case "week" : Return CLng((y.Date.AddDays(-y.DayOfWeek) - x.Date.AddDays(-x.DayOfWeek)).TotalDays / 7)
                Case "hour" : Return (y.Ticks \ TimeSpan.TicksPerHour) - (x.Ticks \ TimeSpan.TicksPerHour)
                Case "minute" : Return (y.Ticks \ TimeSpan.TicksPerMinute) - (x.Ticks \ TimeSpan.TicksPerMinute)
                Case "second" : Return (y.Ticks \ TimeSpan.TicksPerSecond) - (x.Ticks \ TimeSpan.TicksPerSecond)
                Case "millisecond" : Return (y.Ticks \ TimeSpan.TicksPerMillisecond) - (x.Ticks \ TimeSpan.TicksPerMillisecond)
                Case "microsecond" : Return (y.Ticks \ 10) - (x.Ticks \ 10)
                Case Else : Return (y.Ticks - x.Ticks) * 100
            End Select
        End Function
    End Class

    <SqliteFunction(Name:="t_datepart", Arguments:=3, FuncType:=FunctionType.Scalar)>
    Public Class DatePartFunction
        Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            Dim d = ParseDate(args(1))
            If d Is Nothing Then Return DBNull.Value
            Dim v = d.Value
            Select Case Part(args(0))
                Case "year" : Return CLng(v.Year)
                Case "quarter" : Return CLng((v.Month - 1) \ 3 + 1)
                Case "month" : Return CLng(v.Month)
                Case "dayofyear" : Return CLng(v.DayOfYear)
                Case "day" : Return CLng(v.Day)
                ' This week number counts weeks that start on Sunday and ignores the DATEFIRST
                ' value in args(2). SQL Server's week part follows SET DATEFIRST.
                Case "week" : Return CLng((v.DayOfYear + CInt(New Date(v.Year, 1, 1).DayOfWeek) - 1) \ 7 + 1)
                ' SET DATEFIRST n makes day n (1 = Monday ... 7 = Sunday) the first day of the week.
                Case "weekday" : Return CLng((CInt(v.DayOfWeek) - Convert.ToInt32(args(2)) Mod 7 + 7) Mod 7 + 1)
                Case "hour" : Return CLng(v.Hour)
                Case "minute" : Return CLng(v.Minute)
                Case "second" : Return CLng(v.Second)
                Case "millisecond" : Return CLng(v.Millisecond)
                Case "microsecond" : Return (v.Ticks Mod TimeSpan.TicksPerSecond) \ 10
                Case Else : Return (v.Ticks Mod TimeSpan.TicksPerSecond) * 100
            End Select
        End Function
    End Class
End Module

''' <summary>A result column with its T-SQL type; writes COLMETADATA and the rows.</summary>
Public Class ResultColumn
    Public ReadOnly Name As String, Type As String
    Private mLong As Boolean

    Public Sub New(name As String, type As String)
        Me.Name = name
        Me.Type = type
    End Sub

    Public Shared Sub Write(w As TokenWriter, columns As List(Of ResultColumn), rows As List(Of Object()))
        w.U8(&H81) : w.U16(columns.Count)
        For i = 0 To columns.Count - 1
            Dim c = columns(i), index = i
            c.mLong = rows.Any(Function(r) r(index) IsNot Nothing AndAlso (TypeOf r(index) Is Byte() OrElse Convert.ToString(r(index), CultureInfo.InvariantCulture).Length > 4000))
            w.I32(0) : w.U16(1)
            c.TypeInfo(w)
            w.BVarChar(c.Name)
        Next
        For Each r In rows
            w.U8(&HD1)
            For i = 0 To columns.Count - 1
                Try
                    columns(i).Value(w, r(i))
                Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException OrElse TypeOf ex Is TSqlException
                    columns(i).Value(w, Nothing)
                End Try
            Next
        Next
    End Sub

    Private Function Size() As Integer
        Select Case Type
            Case "tinyint" : Return 1
            Case "smallint" : Return 2
            Case "bigint" : Return 8
            Case Else : Return 4
        End Select
    End Function

    Private Sub TypeInfo(w As TokenWriter)
        Select Case Type
            Case "int", "bigint", "smallint", "tinyint" : w.U8(&H26) : w.U8(Size())
            Case "bit" : w.U8(&H68) : w.U8(1)
            Case "real" : w.U8(&H6D) : w.U8(4)
            ' Here decimal and money go out as 8-byte float (FLTN), so clients receive a double
            ' rather than SQL Server's DECIMALN or MONEYN value.
            Case "float", "decimal", "money" : w.U8(&H6D) : w.U8(8)
            ' Here numeric always goes out with precision 38 and scale 0, and Value rounds each
            ' number to a whole Long. SQL Server sends the column's declared precision and scale.
            Case "numeric" : w.U8(&H6C) : w.U8(17) : w.U8(38) : w.U8(0)
            ' Here smalldatetime goes out as 8-byte datetime and keeps its seconds, where SQL
            ' Server sends 4 bytes with minute precision.
            Case "datetime", "smalldatetime" : w.U8(&H6F) : w.U8(8)
            ' Here datetimeoffset goes out as datetime2 with no offset, where SQL Server sends
            ' DATETIMEOFFSETN with the offset in minutes.
            Case "datetime2", "datetimeoffset" : w.U8(&H2A) : w.U8(7)
            Case "date" : w.U8(&H28)
            Case "time" : w.U8(&H29) : w.U8(7)
            Case "varbinary" : w.U8(&HA5) : w.U16(&HFFFF)
            Case Else : w.U8(&HE7) : w.U16(If(mLong, &HFFFF, 8000)) : w.Bytes(TokenWriter.CollationBytes)
        End Select
    End Sub

    Private Shared Sub Bytes(w As TokenWriter, value As Long, count As Integer)
        For i = 0 To count - 1
            w.U8(CInt((value >> (8 * i)) And &HFF))
        Next
    End Sub

    Private Sub Value(w As TokenWriter, v As Object)
        Dim inv = CultureInfo.InvariantCulture
        Select Case Type
            Case "int", "bigint", "smallint", "tinyint"
                If v Is Nothing Then w.U8(0) : Return
                Dim n = Convert.ToInt64(If(TypeOf v Is String, Double.Parse(CStr(v), inv), v), inv)
                w.U8(Size()) : Bytes(w, n, Size())
            Case "bit"
                If v Is Nothing Then w.U8(0) : Return
                w.U8(1) : w.U8(If(Convert.ToDouble(If(TypeOf v Is String, Double.Parse(CStr(v), inv), v), inv) <> 0, 1, 0))
            Case "real"
                If v Is Nothing Then w.U8(0) : Return
                w.U8(4) : w.Bytes(BitConverter.GetBytes(Convert.ToSingle(v, inv)))
            Case "float", "decimal", "money"
                If v Is Nothing Then w.U8(0) : Return
                w.U8(8) : w.Bytes(BitConverter.GetBytes(Convert.ToDouble(v, inv)))
            Case "numeric"
                If v Is Nothing Then w.U8(0) : Return
                Dim n = Convert.ToInt64(v, inv)
                w.U8(17) : w.U8(If(n < 0, 0, 1)) : Bytes(w, Math.Abs(n), 8) : Bytes(w, 0, 8)
            Case "datetime", "smalldatetime", "datetime2", "datetimeoffset", "date", "time"
                Dim d = If(TypeOf v Is TimeSpan, New Date(1900, 1, 1).Add(CType(v, TimeSpan)), SqliteFunctions.ParseDate(v))
                If d Is Nothing Then w.U8(0) : Return
                Dim x = d.Value
                Select Case Type
                    Case "datetime", "smalldatetime"
                        Dim ticks = CLng(Math.Round(x.TimeOfDay.Ticks * 300.0 / TimeSpan.TicksPerSecond))
                        Dim days = CInt((x.Date - New Date(1900, 1, 1)).TotalDays)
                        If ticks >= 300L * 86400 Then ticks -= 300L * 86400 : days += 1
                        w.U8(8) : w.I32(days) : w.I32(CInt(ticks))
                    Case "date"
                        w.U8(3) : Bytes(w, x.Ticks \ TimeSpan.TicksPerDay, 3)
                    Case "time"
                        w.U8(5) : Bytes(w, x.TimeOfDay.Ticks, 5)
                    Case Else
                        w.U8(8) : Bytes(w, x.TimeOfDay.Ticks, 5) : Bytes(w, x.Ticks \ TimeSpan.TicksPerDay, 3)
                End Select
            Case Else
                Dim b As Byte()
                If v Is Nothing Then
                    b = Nothing
                ElseIf TypeOf v Is Byte() Then
                    b = DirectCast(v, Byte())
                Else
                    Dim s = If(TypeOf v Is Double, CDbl(v).ToString("R", inv), If(TypeOf v Is Date, CDate(v).ToString(SqliteFunctions.DateFormat, inv), Convert.ToString(v, inv)))
                    b = Encoding.Unicode.GetBytes(s)
                End If
                If Type = "varbinary" OrElse mLong Then
                    If b Is Nothing Then w.I64(-1) : Return
                    w.I64(b.Length)
                    If b.Length > 0 Then w.I32(b.Length) : w.Bytes(b)
                    w.I32(0)
                Else
                    If b Is Nothing Then w.U16(&HFFFF) : Return
                    w.U16(b.Length) : w.Bytes(b)
                End If
        End Select
    End Sub
End Class
