Imports System.Data.SqlClient
Imports System.IO
Imports System.Windows.Forms

''' <summary>
''' A log with half an hour of audio for 006's exports, on a SQL Server stand-in of its own, in the logging database
''' that 005's SQLDatabase builds: six five-minute segments from 10:00 to 10:30 UTC, each on the same 8 kHz mono
''' WAV file of a 440 Hz sine that sox makes. Its audio folder is a local one. No licence row is made. The converter
''' is found as the server's setup leaves it: its folder in the registry (Mono keeps it where MONO_REGISTRY_PATH says).
''' </summary>
Public Class ExportLog
    Implements IDisposable

    Private Const ServerKey As String = "HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\GaldeLio\Myriad Logging v5\Server"
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath, "export-log-" & Guid.NewGuid.ToString("N"))
    Public ReadOnly ExportFolder As String = Path.Combine(Folder, "exports")
    Public ReadOnly Info As LogConnectionInfo
    Private ReadOnly mServer As SqlServer.TdsServer

    Public Sub New()
        Directory.CreateDirectory(ExportFolder)
        mServer = New SqlServer.TdsServer(Path.Combine(Folder, "data"), 0)
        mServer.Start(False)
        Dim database As New SQLDatabase(Connection("master"))
        If Not database.Create(True) OrElse Not database.Validate() Then Throw New InvalidOperationException(database.LastError)
        Using sox = Process.Start(New ProcessStartInfo("sox", "-n -r 8000 -c 1 -b 16 seg.wav synth 300 sine 440 vol 0.5") With {.WorkingDirectory = Folder, .UseShellExecute = False})
            sox.WaitForExit()
        End Using
        Using conn As New SqlConnection(Connection("MyriadLogging"))
            conn.Open()
            PlaybackLog.Exec(conn, "INSERT INTO [Log] (Name, GUID, StreamType, SharePath, RequestedState) VALUES ('Export', @Guid, 1, 'Logs\Export', 1)", "@Guid", Guid.NewGuid.ToString)
            Dim logId = CInt(New SqlCommand("SELECT ID FROM [Log] WHERE Name = 'Export'", conn).ExecuteScalar())
            For startMinute = 0 To 25 Step 5
                PlaybackLog.Exec(conn, "INSERT INTO [Segment] (LogID, Filename, StartTime, EndTime) VALUES (@Id, 'seg.wav', @Start, @End)",
                     "@Id", logId, "@Start", At(startMinute), "@End", At(startMinute + 5))
            Next
            Info = New LogConnectionInfo(logId, "Export", Connection("MyriadLogging")) With {.LogRootDirectory = Folder & Path.DirectorySeparatorChar}
        End Using
        Dim suite = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", "bin", New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory).Parent.Name))
        Microsoft.Win32.Registry.SetValue(ServerKey, "ConverterPath", suite)
    End Sub

    ''' <summary>A UTC time, minutes after 10:00 on the log's day.</summary>
    Public Function At(minutes As Double) As Date
        Return New Date(2026, 12, 7, 10, 0, 0, DateTimeKind.Utc).AddMinutes(minutes)
    End Function

    Private Function Connection(database As String) As String
        Return $"Data Source=127.0.0.1,{mServer.Port};Initial Catalog={database};User ID=LogUser;Password=secret;Connect Timeout=5;ConnectRetryCount=0"
    End Function

    ''' <summary>The length of an audio file, as 005's reader reads it.</summary>
    Public Shared Function Duration(file As String) As TimeSpan
        Dim reader As New NctAudioReader
        Assert.Equal(0, reader.OpenFile(file))
        Try
            Return reader.Duration
        Finally
            reader.CloseFile()
        End Try
    End Function

    ''' <summary>Closes the message boxes that this thread shows, and gives their texts.</summary>
    Public Shared Function CloseMessageBoxes() As List(Of String)
        Dim boxes = Application.OpenForms.Cast(Of Form).Where(Function(f) f.GetType.FullName.Contains("MessageBox") AndAlso Not f.InvokeRequired).ToList
        For Each box In boxes
            box.Close()
        Next
        Return boxes.Select(Function(b) CStr(b.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)?.GetValue(b))).ToList
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree(ServerKey.Substring(ServerKey.IndexOf("\"c) + 1), False)
            Directory.Delete(Folder, True)
        Catch ex As Exception
        End Try
    End Sub
End Class
