''' <summary>
''' The identity of one log: its database row, name, connection and where its audio lives.
''' </summary>
Public Class LogConnectionInfo
    ''' <summary>
    ''' The log's [Log].[ID].
    ''' </summary>
    Public Property DatabaseID As Integer
    Public Property LogName As String = ""
    ''' <summary>
    ''' The connection string of the log's database.
    ''' </summary>
    Public Property SQLConnection As String = ""
    Public Property Description As String = ""
    ''' <summary>
    ''' The folder segment file names are relative to, ending with a separator.
    ''' </summary>
    Public Property LogRootDirectory As String = ""
    ''' <summary>
    ''' A folder this client reads the audio from instead of LogRootDirectory ("" for none).
    ''' </summary>
    Public Property ClientOverridePath As String = ""
    Public Property Type As LoggingAudioFormat.StreamType = LoggingAudioFormat.StreamType.Soundcard
    Public Property GUID As String = ""
    ''' <summary>
    ''' The device or URL the log records.
    ''' </summary>
    Public Property Source As String = ""

    Public Sub New()
    End Sub

    Public Sub New(id As Integer, name As String, connectionString As String)
        DatabaseID = id
        LogName = name
        SQLConnection = connectionString
    End Sub

    Public Overrides Function ToString() As String
        Return LogName
    End Function
End Class
