Imports System.IO

''' <summary>The SQL Server stand-in (stubs/SqlServer), started once in this process on a free port with a fresh data folder.</summary>
Public Class StandInServer
    Private Shared sServer As SqlServer.TdsServer
    Private Shared ReadOnly sLock As New Object

    Public Shared Sub Start()
        SyncLock sLock
            If sServer IsNot Nothing Then Return
            Dim data = Path.Combine(Path.GetTempPath(), "standin-" & Guid.NewGuid().ToString("N"))
            sServer = New SqlServer.TdsServer(data, 0)
            sServer.Start(True)
            AddHandler AppDomain.CurrentDomain.ProcessExit, Sub()
                                                                sServer.Stop()
                                                                Try
                                                                    Directory.Delete(data, True)
                                                                Catch ex As IOException
                                                                End Try
                                                            End Sub
        End SyncLock
    End Sub

    ''' <summary>The server name a user types: the instance name where this server answers the SQL Browser (another may hold its port).</summary>
    Public Shared Function ServerName() As String
        Return If(sServer.BrowserRunning, "localhost\SQLEXPRESS", $"127.0.0.1,{sServer.Port}")
    End Function

    Public Shared Function ConnectionString(Optional database As String = "master") As String
        Return $"Data Source=127.0.0.1,{sServer.Port};Initial Catalog={database};User ID=LogUser;Password=secret;Persist Security Info=False;Connect Timeout=5;ConnectRetryCount=0"
    End Function
End Class

