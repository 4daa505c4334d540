Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>The logging database made by 005's SQLDatabase.Create and Validate on the SQL Server stand-in, once per test run.</summary>
Public Class LoggingDb
    ''' <summary>
    ''' Cached connection string for the MyriadLogging database; it stays Nothing until the first
    ''' successful ConnectionString call, and every later caller reuses it.
    ''' </summary>
    Private Shared sConnection As String
    Private Shared ReadOnly sLock As New Object

    ''' <summary>
    ''' Holding sLock around the whole build means concurrent first callers wait until Create and
    ''' Validate finish. A failure throws with db.LastError and leaves sConnection Nothing, so the
    ''' next call tries the build again.
    ''' </summary>
    Public Shared Function ConnectionString() As String
        SyncLock sLock
            If sConnection Is Nothing Then
                ' LoggingDatabaseTests makes the same database under its own lock; made twice at once, the
                ' two Create/Validate runs on the stand-in lose the settings written in between.
                Dim sameDatabase As New LoggingDatabaseTests()
                ' Create and Validate run through the master connection; the cached string names
                ' MyriadLogging only after both succeed.
                Dim db As New SQLDatabase(StandInServer.ConnectionString())
                If Not db.Create() OrElse Not db.Validate() Then Throw New InvalidOperationException(db.LastError)
                sConnection = StandInServer.ConnectionString("MyriadLogging")
            End If
            Return sConnection
        End SyncLock
    End Function

    Public Shared Function Exec(sql As String, ParamArray values() As Object) As Object
        Using conn As New SqlConnection(ConnectionString()), cmd As New SqlCommand(sql, conn)
            conn.Open()
            ' Step 2 pairs index 0 with 1, then 2 with 3, and so on.
            For i = 0 To values.Length - 1 Step 2
                cmd.Parameters.AddWithValue(CStr(values(i)), values(i + 1))
            Next
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' Takes the same name/value pairs as Exec but keeps every row as an object array. No rows
    ''' gives an empty list, not Nothing.
    ''' </summary>
    Public Shared Function Rows(sql As String, ParamArray values() As Object) As List(Of Object())
        Dim result As New List(Of Object())
        Using conn As New SqlConnection(ConnectionString()), cmd As New SqlCommand(sql, conn)
            conn.Open()
            For i = 0 To values.Length - 1 Step 2
                cmd.Parameters.AddWithValue(CStr(values(i)), values(i + 1))
            Next
            Using rdr = cmd.ExecuteReader()
                While rdr.Read()
                    ' A VB array bound is the upper index, so FieldCount - 1 gives exactly
                    ' FieldCount slots for GetValues.
                    Dim row(rdr.FieldCount - 1) As Object
                    rdr.GetValues(row)
                    result.Add(row)
                End While
            End Using
        End Using
        Return result
    End Function

    ''' <summary>Sets (or adds) an application setting in SettingsV5.</summary>
    Public Shared Sub SetAppSetting(item As String, value As String)
        ' Deleting and inserting in one batch replaces any earlier rows for the item, so repeated
        ' calls leave one row rather than duplicates.
        Exec("DELETE FROM [SettingsV5] WHERE [Item]=@Item; INSERT INTO [SettingsV5] ([Item],[Value]) VALUES (@Item,@Value)", "@Item", item, "@Value", value)
    End Sub

    ''' <summary>A new [Log] row with the given root directory; returns its ID.</summary>
    Public Shared Function NewLog(name As String, root As String) As Integer
        ' SCOPE_IDENTITY is the identity made by this INSERT in this batch; the cast to INT hands
        ' CInt an integer. Each call uses a fresh GUID and zero for the type, state and hour
        ' columns.
        Return CInt(Exec("INSERT INTO [Log] (Name,[GUID],StreamType,RequestedState,RootDirectory,StandardiseAfterHours,ArchiveAfterHours,DeleteAfterHours) VALUES (@Name,@Guid,0,0,@Root,0,0,0); SELECT CAST(SCOPE_IDENTITY() AS INT)",
                         "@Name", name, "@Guid", Guid.NewGuid().ToString(), "@Root", root))
    End Function
End Class

''' <summary>Debian's aiosmtpd on a free loopback port, storing each message it takes in a maildir.</summary>
Public Class SmtpSink
    ''' <summary>
    ''' Stays Nothing until the first Start, which checks it so the server is launched once per
    ''' process.
    ''' </summary>
    Private Shared sProcess As Process
    Private Shared sDir As String
    Public Shared Property Port As Integer

    Private Shared ReadOnly sLock As New Object

    ''' <summary>
    ''' Tests may call this repeatedly; only the first call, under sLock, starts the server.
    ''' </summary>
    Public Shared Sub Start()
        SyncLock sLock
            If sProcess Is Nothing Then StartServer()
        End SyncLock
    End Sub

    Private Shared Sub StartServer()
        ' A new random folder per run, so the maildir holds only this run's messages.
        sDir = Path.Combine(Path.GetTempPath(), "smtp-" & Guid.NewGuid().ToString("N"))
        Port = FreePort()
        ' -n skips setuid, -l binds loopback on Port, and -c Mailbox writes each message into the
        ' sDir maildir.
        sProcess = Process.Start(New ProcessStartInfo("/usr/bin/python3", $"-m aiosmtpd -n -l 127.0.0.1:{Port} -c aiosmtpd.handlers.Mailbox ""{sDir}""") With {.UseShellExecute = False})
        AddHandler AppDomain.CurrentDomain.ProcessExit, Sub()
                                                            If Not sProcess.HasExited Then sProcess.Kill()
                                                        End Sub
        ' Tries a TCP connect every 100 ms until the server accepts. The When filter lets the
        ' SocketException escape after 10 seconds, so Start fails rather than waiting forever.
        Dim deadline = Now.AddSeconds(10)
        Do
            Try
                Using c As New TcpClient("127.0.0.1", Port)
                End Using
                Exit Do
            Catch ex As SocketException When Now < deadline
                Threading.Thread.Sleep(100)
            End Try
        Loop
        ' These settings point mail sending at this server; writing them also creates the logging
        ' database if no earlier call has.
        LoggingDb.SetAppSetting("Application.SMTPServer", "127.0.0.1")
        LoggingDb.SetAppSetting("Application.EmailPort", CStr(Port))
        LoggingDb.SetAppSetting("Application.FromEmailAddress", "logger@example.org")
        LoggingDb.SetAppSetting("Application.EmailAlertAddress.1", "admin@example.org")
    End Sub

    ''' <summary>Waits for a message whose raw text (headers and decoded parts) contains marker.</summary>
    Public Shared Function WaitFor(marker As String, Optional timeoutMs As Integer = 10000) As String
        ' The new folder may not exist before the first message arrives, hence the Exists check.
        ' Files are reread on each pass, so a matching message can be returned to more than one
        ' caller.
        Dim deadline = Now.AddMilliseconds(timeoutMs)
        Do
            If Directory.Exists(Path.Combine(sDir, "new")) Then
                For Each f In Directory.GetFiles(Path.Combine(sDir, "new"))
                    Dim text = Decode(File.ReadAllText(f))
                    If text.Contains(marker) Then Return text
                Next
            End If
            ' The deadline is checked after a scan, so even a zero timeout scans once.
            If Now > deadline Then Return Nothing
            Threading.Thread.Sleep(100)
        Loop
    End Function

    ''' <summary>The message with quoted-printable text decoded and its base64 parts decoded after it.</summary>
    Private Shared Function Decode(raw As String) As String
        ' Soft line breaks are removed before =XX pairs are replaced, so a code split across lines
        ' is joined first; for example, =3D becomes "=".
        Dim qp = Text.RegularExpressions.Regex.Replace(raw, "=\r?\n", "")
        qp = Text.RegularExpressions.Regex.Replace(qp, "=([0-9A-F]{2})", Function(m) ChrW(Convert.ToInt32(m.Groups(1).Value, 16)))
        Dim sb As New Text.StringBuilder(qp)
        ' Skips the remaining headers up to the blank line, then captures the base64 body. Each
        ' body is decoded as UTF-8 and appended after the quoted-printable text, so the marker
        ' search covers both.
        For Each m As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(raw, "Content-Transfer-Encoding: base64\r?\n(?:[^\r\n]+\r?\n)*\r?\n([A-Za-z0-9+/=\r\n]+)")
            Dim bytes = Convert.FromBase64String(m.Groups(1).Value.Replace(vbCr, "").Replace(vbLf, ""))
            sb.AppendLine(Text.Encoding.UTF8.GetString(bytes))
        Next
        Return sb.ToString()
    End Function

    Public Shared Function FreePort() As Integer
        ' Port 0 makes the OS choose a free port; stopping the listener releases it so aiosmtpd
        ' can bind it.
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim p = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return p
    End Function
End Class
