Imports System.ComponentModel
Imports System.Data.SqlClient

''' <summary>
''' One row of a database's description: what kind of database it is, its version and who last
''' used it.
''' </summary>
Public Class DatabaseDescription

    ''' <summary>
    ''' Values come from the Type column through Val and CType, so a number with no member here
    ''' still converts without error.
    ''' </summary>
    Public Enum DatabaseTypeEnum
        <Description("Logging")>
        MyriadLogging = 1
    End Enum

    Public Property DatabaseType As DatabaseTypeEnum
    Public Property DatabaseSubType As Integer
    Public Property Description As String = ""
    Public Property Version As Single
    Public Property LastAccessedDateTime As Date
    Public Property LastAccessedSoftware As String = ""

    ''' <summary>
    ''' Reads the rows of the old (v4) [Description] table. A missing table or any error gives an
    ''' empty list.
    ''' </summary>
    Public Shared Function ReadFromDatabase(connection As SqlConnection, transaction As SqlTransaction, silentMode As Boolean) As List(Of DatabaseDescription)
        ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim result As New List(Of DatabaseDescription)
        Try
            ' When the table is missing the batch returns no result set, so the reader has no
            ' columns and no rows and the list stays empty without an exception.
            Using cmd As New SqlCommand("IF OBJECT_ID(N'[dbo].[Description]', N'U') IS NOT NULL SELECT * FROM [dbo].[Description]", connection, transaction)
                Using reader As SqlDataReader = cmd.ExecuteReader
                    ' Names are matched without case, so readColumn can give Nothing for a column
                    ' this table version lacks instead of throwing.
                    Dim columns As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                    For i As Integer = 0 To reader.FieldCount - 1
                        columns.Add(reader.GetName(i))
                    Next
                    Dim readColumn = Function(name As String) As Object
                                         ' DBNull becomes Nothing so the If(...) fallbacks below
                                         ' apply.
                                         If Not columns.Contains(name) OrElse IsDBNull(reader(name)) Then Return Nothing
                                         Return reader(name)
                                     End Function
                    While reader.Read
                        Dim item As New DatabaseDescription
                        item.DatabaseType = CType(Val(readColumn("Type")), DatabaseTypeEnum)
                        item.DatabaseSubType = CInt(Val(readColumn("SubType")))
                        item.Description = CStr(If(readColumn("Description"), ""))
                        ' Val reads the leading number, e.g. "4.1b" gives 4.1.
                        item.Version = CSng(Val(readColumn("Version")))
                        ' LastAccessedDateTime is preferred and LastAccessedDateUtc used if it is
                        ' absent or null; with neither, the property keeps its default Date.
                        Dim lastAccessed = If(readColumn("LastAccessedDateTime"), readColumn("LastAccessedDateUtc"))
                        If lastAccessed IsNot Nothing Then item.LastAccessedDateTime = CDate(lastAccessed)
                        item.LastAccessedSoftware = CStr(If(readColumn("LastAccessedSoftware"), ""))
                        result.Add(item)
                    End While
                End Using
            End Using
        Catch ex As Exception
            ' Rows added before a failure stay in the list that is returned.
            ReportError("reading the database description", ex, silentMode)
        End Try
        ' The success path and the caught-error path both reach this call, so it pairs with
        ' EnterMethod.
        ___BRDebug.ExitMethod(DebugMode.Normal)
        Return result
    End Function
End Class
