' Holds a recently used log connection: an ID, a display name, a SQL connection string and an
' optional client path. It turns these into a single delimited string and parses them back. It
' also works out a server name from the connection string. Two entries are equal when their IDs
' and data sources match.
Imports System.Data.OleDb
Imports System.Data.SqlClient

Public Class MruLog

  Public Sub New()
  End Sub

#Region "Properties"

  Public Property ID As Integer
  Public Property Name As String = String.Empty
  Public Property SqlConnection As String = String.Empty
  Public Property ClientOverridePath As String

  Public ReadOnly Property ServerName As String
    Get
      Try
        Dim builder As SqlConnectionStringBuilder = New SqlConnectionStringBuilder(SqlConnection)
        ' A data source of "srv\inst" gives "SRV". A connection string that can't be parsed gives
        ' the fixed "LOGGING SERVER".
        Return builder.DataSource.Split("\")(0).ToUpper
      Catch ex As Exception
        Return "Logging Server".ToUpper
      End Try
    End Get
  End Property

  Private _Description As String = Nothing
  Public Property Description As String
    Get
      ' Blank or whitespace-only descriptions read back as Nothing.
      If String.IsNullOrWhiteSpace(_Description) Then Return Nothing
      Return _Description
    End Get
    Set(value As String)
      _Description = value
    End Set
  End Property

#End Region

#Region "Parse Class to/from string (name!::::~::::!sqlconnection)"

  Public Overloads Function ToString() As String
    ' Overloads hides Object.ToString, so this format is used only when the call is made through
    ' an MruLog reference.
    Return String.Format("{0}{1}{2}{3}{4}{5}{6}", ID, "!::::~::::!", Name, "!::::~::::!", SqlConnection, "!::::~::::!", ClientOverridePath)
  End Function

  Public Shared Function FromString(ByVal str As String) As MruLog
    Dim returnValue As MruLog = Nothing

    Try
      Dim vals() As String = Split(str, "!::::~::::!")
      ' At least three parts are needed. ClientOverridePath is read only when there are exactly
      ' four parts.
      If vals.GetUpperBound(0) >= 2 Then
        returnValue = New MruLog
        ' A non-numeric ID throws after the object has been created, so the Catch returns a
        ' default MruLog rather than Nothing.
        returnValue.ID = vals(0)
        returnValue.Name = vals(1)
        returnValue.SqlConnection = vals(2)

        If vals.GetUpperBound(0) = 3 Then
          returnValue.ClientOverridePath = vals(3)
        End If
      End If
    Catch ex As Exception
    End Try

    Return returnValue
  End Function

  ''' <summary>
  ''' Name, path and the rest of the connection string are ignored; only the ID and the
  ''' case-insensitive data source count.
  ''' </summary>
  Public Function Equals(other As GaldeLio.MruLog) As Boolean
    If other Is Nothing Then Return False

    If Not ID = other.ID Then Return False

    Dim sqlCs As SqlConnectionStringBuilder = New SqlConnectionStringBuilder(Me.SqlConnection)
    Dim otherSqlCs As SqlConnectionStringBuilder = New SqlConnectionStringBuilder(other.SqlConnection)

    If sqlCs.DataSource.ToLower = otherSqlCs.DataSource.ToLower Then
      Return True
    Else
      Return False
    End If
  End Function

#End Region

End Class
