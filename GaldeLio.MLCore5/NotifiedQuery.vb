Imports System.Threading
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Xml.Linq

''' <summary>
''' Provides SQL notification events.
''' </summary>
Public Class NotifiedQuery

    Public Class NotificationParams
        Public CommandString As String
        Public Params As List(Of NotificationParameter)

        Public Sub New()

        End Sub

        Public Sub New(ByVal cmdString As String, ByVal newParams As List(Of NotificationParameter))
            CommandString = cmdString
            Params = newParams
        End Sub
    End Class

    Public Class NotificationParameter
        Public ParameterName As String
        Public Value As Object

        Public Sub New()

        End Sub

        Public Sub New(ByVal parameterName As String, ByVal value As Object)
            Me.ParameterName = parameterName
            Me.Value = value
        End Sub

        ''' <summary>
        ''' Names match case-insensitively. A DBNull on the other side matches Nothing on this side,
        ''' but a DBNull here does not match Nothing there.
        ''' </summary>
        Public Function IsSame(ByVal paramValue As NotificationParameter) As Boolean
            If paramValue?.ParameterName Is Nothing Then
                Return False
            End If
            With paramValue
                If Not .ParameterName.Equals(ParameterName, StringComparison.InvariantCultureIgnoreCase) Then
                    Return False
                Else
                    'Might be nothing, DBNull or value
                    If .Value Is Nothing AndAlso Me.Value Is Nothing Then
                        Return True
                    ElseIf .Value Is DBNull.Value AndAlso Me.Value Is Nothing Then
                        Return True
                    ' Equals is type-sensitive, so a boxed Integer 1 does not equal a boxed Long
                    ' 1.
                    ElseIf .Value IsNot Nothing AndAlso .Value.Equals(Me.Value) Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            End With
        End Function
    End Class

    Public Property ConnectionStr As String
    Private mCommandText As String
    WithEvents mDependency As SqlDependency
    Private mbStarted As Boolean
    Private mTimeoutSs As Integer = 0
    Private sqlParameters As NotificationParams

    Public Event OnChanged(ByVal sender As Object, e As SqlNotificationEventArgs)
    ''' <summary>
    ''' parameters must not be Nothing. Otherwise the exception is logged and rethrown. CommandText
    ''' is set before mbStarted, so no query runs here. iTimeoutSs is the subscription timeout in
    ''' seconds.
    ''' </summary>
    Public Sub New(ByRef connectionStr As String, ByVal parameters As NotificationParams, Optional iTimeoutSs As Integer = 30)
        EnterMethod()

        Try
            mTimeoutSs = iTimeoutSs
            Me.ConnectionStr = connectionStr
            Me.CommandText = parameters.CommandString
            Me.sqlParameters = parameters

        Catch ex As Exception
            ExitMethod(ex.Message)

            Throw
        End Try

        ExitMethod()
    End Sub

    ''' <summary>
    ''' Using SQLcmd enable service broker for a database
    ''' </summary>
    ''' <param name="ServerConnStr">Connection string for the database</param>
    ''' <param name="DatabaseName">Database to be updated</param>
    ''' <param name="CloseExistingConnections">If True terminate any open connections to the database</param>
    ''' <returns>True if command successful</returns>
    ''' <remarks>
    ''' The logged on user requires permissions for the database. If any connections to the database are open the command will fail unless close existing connections is true But even then it can fail with the message
    ''' Changing to broker enable mode requires the requesting session to be the only user in the database.
    ''' </remarks>
    Public Shared Function EnableServiceBroker(ByRef ServerConnStr As String, ByRef DatabaseName As String, ByRef CloseExistingConnections As Boolean) As Boolean
        EnterMethod()
        Dim bResult As Boolean
        ' Doubling each "]" keeps the name inside the brackets, e.g. a]b becomes [a]]b].
        Dim sqlCmd = "ALTER DATABASE [" & Replace(DatabaseName, "]", "]]") & "] SET ENABLE_BROKER"
        If CloseExistingConnections Then
            ' Rolls back and disconnects other sessions so the ALTER can take exclusive use of the
            ' database.
            sqlCmd &= " WITH ROLLBACK IMMEDIATE"
        End If
        Try
            Using SqlConnection As New SqlClient.SqlConnection(ServerConnStr)
                SqlConnection.Open()
                Using SqlCommand As New SqlClient.SqlCommand(sqlCmd, SqlConnection)
                    SqlCommand.ExecuteNonQuery()
                End Using
            End Using
            bResult = True
        Catch ex As Exception
            ' A failure is logged and reported as False, not thrown.
            ExitMethod(ex.Message)
            bResult = False
        End Try
        ExitMethod()
        Return bResult
    End Function

    ''' <summary>
    ''' Replace which messages are consumed depending upon the sequence they are received
    ''' </summary>
    ''' <param name="ServerConnStr">Connection string for the database</param>
    ''' <param name="DatabaseName">Database to be updated</param>
    ''' <returns>True if command successful</returns>
    ''' <remarks>
    ''' SQLcmd enable the new broker for a database. 
    ''' The logged on user requires permissions for the database.
    ''' Changing to new broker mode requires the requesting session to be the only user in the database.
    ''' </remarks>
    Public Function SetNewServiceBroker(ByRef ServerConnStr As String, ByRef DatabaseName As String) As Boolean

        EnterMethod()
        Dim bResult As Boolean

        Try

            Using SqlConnection As New SqlClient.SqlConnection(ServerConnStr)
                SqlConnection.Open()
                Using SqlCommand As New SqlClient.SqlCommand("ALTER DATABASE [" & Replace(DatabaseName, "]", "]]") & "] SET NEW_BROKER", SqlConnection)
                    SqlCommand.ExecuteNonQuery()
                End Using
            End Using
            bResult = True
        Catch ex As Exception
            ExitMethod(ex.Message)
            ' Unlike EnableServiceBroker, failures are rethrown to the caller.
            Throw
        End Try
        ExitMethod()
        Return bResult
    End Function

    ''' <summary>
    ''' Determine whether service broker is available in a database.
    ''' </summary>
    ''' <param name="ServerConnStr">Server connection string</param>
    ''' <param name="DatabaseName">Database name</param>
    ''' <returns>True if service broker is available.</returns>
    Public Shared ReadOnly Property ServiceBrokerIsEnabled(ServerConnStr As String, DatabaseName As String) As Boolean
        Get
            EnterMethod()
            Dim bEnabled As Boolean
            Dim dbCmd As String = "SELECT is_broker_enabled FROM sys.databases WHERE name = @DatabaseName;"
            Try
                Using mySqlConn As New SqlClient.SqlConnection(ServerConnStr)
                    mySqlConn.Open()
                    Using mySqlCmd As SqlClient.SqlCommand = New SqlClient.SqlCommand(dbCmd, mySqlConn)
                        ' Nothing is sent as "". An unknown name returns no row, and
                        ' ExecuteScalar's Nothing converts to False.
                        mySqlCmd.Parameters.AddWithValue("@DatabaseName", If(DatabaseName, ""))
                        bEnabled = Convert.ToBoolean(mySqlCmd.ExecuteScalar())
                    End Using
                End Using
            Catch ex As Exception
                ' Connection errors also report False, so callers cannot tell them apart from a
                ' disabled broker.
                Append("Error getting ServiceBrokerIsEnabled: " & ex.Message, DebugMode.Normal, DebugIndent.None)
                bEnabled = False
            End Try
            ExitMethod()
            Return bEnabled
        End Get
    End Property

    Private Sub RunInitCommands()
        EnterMethod()
        Try
            'Create a init command xml
            Dim initCommands As XElement = <Initialisation>
                        SET ANSI_NULLS ON;
                        SET ANSI_PADDING ON;
                        SET ANSI_WARNINGS ON;
                        SET CONCAT_NULL_YIELDS_NULL ON;
                        SET QUOTED_IDENTIFIER ON;
                        SET NUMERIC_ROUNDABORT OFF;
                        SET ARITHABORT ON;
                   </Initialisation>
            Using SqlConn As New SqlConnection(ConnectionStr)
                SqlConn.Open()
                ' The XML literal's Value is the text of all the SET statements, sent as one
                ' batch.
                Using SqlCmd As New SqlCommand(initCommands.Value, SqlConn)
                    SqlCmd.ExecuteNonQuery()
                End Using
            End Using
        Catch ex As Exception
            ExitMethod(ex.Message)
            ' Rethrowing stops StartNotifications before mbStarted is set.
            Throw
        End Try
        ExitMethod()
    End Sub

#Region "Properties"

    Public Property CommandText As String
        Get
            Return mCommandText
        End Get
        Set(value As String)
            ' Assigning the same text does nothing. A changed text while started re-registers the
            ' subscription at once.
            If value <> mCommandText Then
                mCommandText = value
                If (mbStarted) Then
                    InitNotification()
                End If
            End If
        End Set
    End Property

#End Region

#Region "Public Methods"


    ''' <summary>
    ''' This Start method MUST be called once per application domain, prior to using any of the methods of the SqlDependency class.
    ''' </summary>
    ''' <remarks>The container method for any static execution method.</remarks>
    Public Shared Sub StartDependency(ByVal connectionStr As String)
        EnterMethod2(DebugMode.Normal, connectionStr, "StartDependency", "D:\Developer\SourceSVN\Common\DotNet\Modules\NotifiedQuery.vb", 274)
        Try
            ' Errors are logged and swallowed, so a failed start goes unnoticed by the caller.
            SqlDependency.Start(connectionStr)
        Catch ex As Exception
            Append2(DebugMode.Errors, ex.Message)
        End Try
        ExitMethod2(DebugMode.Normal, "", "StartDependency", "D:\Developer\SourceSVN\Common\DotNet\Modules\NotifiedQuery.vb", 284)
    End Sub
    ''' <summary>
    ''' the Stop method should be called once for each call to the Start method with a particular connection string, when appropriate for the application.
    ''' </summary>
    ''' <remarks>The container method for any static execution method.</remarks>
    Public Shared Sub StopDependency(ByVal connectionStr As String)
        EnterMethod2(DebugMode.Normal, connectionStr, "StopDependency", "D:\Developer\SourceSVN\Common\DotNet\Modules\NotifiedQuery.vb", 290)
        Try
            SqlDependency.Stop(connectionStr)
        Catch ex As Exception
            Append2(DebugMode.Errors, ex.Message)
        End Try
        ExitMethod2(DebugMode.Normal, "", "StopDependency", "D:\Developer\SourceSVN\Common\DotNet\Modules\NotifiedQuery.vb", 300)
    End Sub

    Public Sub StartNotifications()
        EnterMethod()

        Try
            RunInitCommands()

            ' Set before InitNotification so the handler accepts the first notification.
            mbStarted = True
            InitNotification()

        Catch ex As Exception
            mbStarted = False
            ExitMethod(ex.Message)
            Throw
        End Try
        ExitMethod()
    End Sub
    Public Sub StopNotifications()
        EnterMethod2(DebugMode.Normal, "", "StopNotifications", "D:\Developer\SourceSVN\Common\DotNet\Modules\NotifiedQuery.vb", 341)

        Try
            ' Clearing the flag makes the handler ignore notifications already in flight. Setting
            ' the WithEvents field to Nothing detaches the handler.
            mbStarted = False
            mDependency = Nothing
        Catch ex As Exception
            Append2(DebugMode.Errors, ex.Message)
        End Try
        ExitMethod2(DebugMode.Normal, "", "StopNotifications", "D:\Developer\SourceSVN\Common\DotNet\Modules\NotifiedQuery.vb", 355)
    End Sub
#End Region

#Region "Private Methods"

    Private Sub InitNotification()
        EnterMethod()

        Try
            Using SqlConn As New SqlConnection(ConnectionStr)
                SqlConn.Open()

                Using SqlCmd As New SqlCommand(CommandText, SqlConn)
                    ' If Params is Nothing, no parameters are added.
                    If Not sqlParameters Is Nothing AndAlso sqlParameters.Params IsNot Nothing AndAlso sqlParameters.Params.Count > 0 Then
                        For Each prm As NotificationParameter In sqlParameters.Params
                            SqlCmd.Parameters.AddWithValue(prm.ParameterName, prm.Value)
                        Next
                    End If

                    ' The dependency must be bound to the command before it executes, because
                    ' executing the command registers the subscription.
                    mDependency = New SqlDependency(SqlCmd, Nothing, mTimeoutSs)
                    SqlCmd.ExecuteNonQuery()
                End Using
            End Using
        Catch ex As Exception
            ' Failures are swallowed, so mDependency can stay Nothing and no further events
            ' arrive.
            ExitMethod(ex.Message)
        End Try
        ExitMethod()
    End Sub

    ''' <summary>
    ''' Handler for database change. 
    ''' </summary>
    ''' <param name="sender">The notification object</param>
    ''' <param name="e">The message</param>
    Private Sub mDependency_OnChange(sender As Object, e As SqlNotificationEventArgs) Handles mDependency.OnChange
        ' Notifications arriving after StopNotifications are ignored.
        If (mbStarted) Then
            EnterMethod2(DebugMode.Normal, String.Format("Info:{0}, Type:{1}", e.Info.ToString(), e.Type.ToString()), "mDependency_OnChange", "D:\Developer\SourceSVN\Common\DotNet\Modules\NotifiedQuery.vb", 403)

            'Remove the dependancy so it won't keep firing for each notification            
            mDependency = Nothing

            ' Subscribers run on the notification thread before the wait and re-registration.
            ' Changes made before InitNotification completes raise no event.
            RaiseEvent OnChanged(sender, e)

            'Sleep 1.5s to create a delay while updates propagate through. Otherwise we receive multiple notifications. 
            'Although the message is asynchronous it is in its own thread and can be slept
            Thread.Sleep(1500)

            'Need to redefine sql notification for next event
            InitNotification()

            ExitMethod2(DebugMode.Normal, "", "mDependency_OnChange", "D:\Developer\SourceSVN\Common\DotNet\Modules\NotifiedQuery.vb", 413)
        End If
    End Sub

#End Region


End Class
