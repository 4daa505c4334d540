Imports Microsoft.Win32
Imports System.Data.SqlClient
Imports System.Data.Common
Imports System.Text

''' <summary>
''' Holds one SQL Server connection configuration in two forms: individual fields (Standard mode)
''' and a full connection string (Advanced mode). In Standard mode the string is rebuilt from the
''' fields, and assigning a string parses it back into the fields.
''' </summary>
Public Class SQLConnSettings
    'Used to store the SQL Server connection parameters

    'Note: this class is nearly identical to PrinoVikDB.clsSQLConnSettings (and should be kept so)

    'Note that when any of the settings below are changed (and settings are in Standard mode), then
    '    the AdvancedSettings value is automatically updated

    Public Property ServerVersion As SQLVersion
    ''' <summary>
    ''' The numeric values are what ReadSettings and WriteSettings exchange with the registry, and
    ''' CheckSettingsValid treats 0 as an unset version.
    ''' </summary>
    Public Enum SQLVersion
        v2008 = 10
        v2012 = 11
    End Enum
    Public Property SQLEnabled As Boolean = True
    Public Property LoginName As String = ""
    Public Property Password As String = ""
    ''' <summary>
    ''' Backing store for AdvancedSettingsString. UpdateAdvancedString writes it directly, so
    ''' rebuilding the string does not run the parsing setter.
    ''' </summary>
    Private mstrAdvancedSettingsString As String = ""
    Private mstrAdditionalParameters As String = ""
    Public Property AuthenticationMode As SQLAuthMode = SQLAuthMode.Windows
    Public Property ServerNameInstance As String = ""
    Public Property SettingsMode As SQLSettingsMode = SQLSettingsMode.Standard

    ''' <summary>
    ''' Stored as a DWord by WriteSettings and read back with CInt, so the order of members fixes
    ''' the stored numbers.
    ''' </summary>
    Public Enum SQLAuthMode
        Windows
        SQLServer
    End Enum

    Public Enum SQLSettingsMode
        Standard
        Advanced
    End Enum

    ''' <summary>
    ''' Nothing is turned into an empty string on both get and set, so the Trim and EndsWith calls
    ''' in UpdateAdvancedString never see Nothing.
    ''' </summary>
    Public Property AdditionalParameters As String
        Get
            Return If(mstrAdditionalParameters, "")
        End Get
        Set(value As String)
            mstrAdditionalParameters = If(value, "")
        End Set
    End Property

    Public Function ReadSettings(hKey As RegistryHive, RegKey As String) As Boolean
        EnterMethod(RegKey)
        Dim objReg As RegistryKey
        Dim objSQLKey As RegistryKey
        Dim lngEnabled As Integer

        ' Maps the hive enum to the matching root key. Any other value makes the method return
        ' False before any key is opened.
        Select Case hKey
            Case RegistryHive.ClassesRoot
                objReg = My.Computer.Registry.ClassesRoot
            Case RegistryHive.CurrentConfig
                objReg = My.Computer.Registry.CurrentConfig
            Case RegistryHive.CurrentUser
                objReg = My.Computer.Registry.CurrentUser
            Case RegistryHive.LocalMachine
                objReg = My.Computer.Registry.LocalMachine
            Case RegistryHive.PerformanceData
                objReg = My.Computer.Registry.PerformanceData
            Case RegistryHive.Users
                objReg = My.Computer.Registry.Users
            Case Else
                ExitMethod("Invalid hKey")
                Return False
        End Select
        If RegKey = "" Then
            ExitMethod("Empty reg key")
            Return False
        End If

        ' Opened read-only. A missing key returns False and leaves every property as it was.
        objReg = objReg.OpenSubKey(RegKey)
        If objReg Is Nothing Then Return False

        'Open the SQL Connection in the registry
        objSQLKey = objReg.OpenSubKey("SQLConnection", RegistryKeyPermissionCheck.ReadSubTree)
        'if the SQLConection key does not exist, set SQLEnabled to -1
        If objSQLKey Is Nothing Then
            ' -1 marks the absence of the current-style SQLConnection subkey and selects the older
            ' single-value layout below.
            lngEnabled = -1
        Else
            'Otherwise, read the SQLEnabled setting to see whether or not SQL is enabled
            lngEnabled = Val(objSQLKey.GetValue("SQLEnabled", -1))
        End If

        If lngEnabled = -1 Then
            'If the SQLConnection key is missing, revert to the old-style connection string from the registry
            Dim strAdvanced = CStr(objReg.GetValue("SQLServerConnect", ""))
            ' SQLServerConnection wins over SQLServerConnect when both exist. Assigning through
            ' the AdvancedSettingsString setter parses the string, so SQLEnabled, SettingsMode and
            ' the server and login fields all come from it. An empty string leaves SQL disabled.
            AdvancedSettingsString = CStr(objReg.GetValue("SQLServerConnection", strAdvanced))
        Else
            'Read all current-style settings from the registry into this object/class
            SQLEnabled = lngEnabled
            SettingsMode = CInt(objSQLKey.GetValue("SettingsMode", SQLSettingsMode.Standard))
            ServerNameInstance = CStr(objSQLKey.GetValue("ServerNameInstance", ""))
            ' A missing or non-numeric PreferPrinoVikSQL value gives 0, selecting the 2008
            ' default.
            If Val(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\GaldeLio\PreferPrinoVikSQL", "", 0)) > 0 Then
                'Prefer PrinoVikSQL
                ServerVersion = CInt(objSQLKey.GetValue("ServerVersion", SQLVersion.v2012))
            Else
                'Otherwise use version that's in the reg key
                ServerVersion = CInt(objSQLKey.GetValue("ServerVersion", SQLVersion.v2008))
            End If

            ' AdditionalParameters is read before the Standard-mode rebuild below, so the rebuilt
            ' string includes it.
            AuthenticationMode = CInt(objSQLKey.GetValue("AuthenticationMode", SQLAuthMode.Windows))
            LoginName = CStr(objSQLKey.GetValue("LoginName", ""))
            Password = CStr(objSQLKey.GetValue("Password", ""))
            AdditionalParameters = CStr(objSQLKey.GetValue("AdditionalParameters", ""))
            If SettingsMode = SQLSettingsMode.Advanced Then
                ' This assignment goes through the parsing setter. A stored advanced string that
                ' contains a Data Source entry therefore switches the object back to Standard mode
                ' and overwrites ServerNameInstance, the login fields and AdditionalParameters
                ' read above.
                AdvancedSettingsString = CStr(objSQLKey.GetValue("AdvancedSettingsString", ""))
            Else
                UpdateAdvancedString()
            End If
        End If

        If objSQLKey IsNot Nothing Then objSQLKey.Close()
        objReg.Close()

        ExitMethod()
        Return True
    End Function

    ''' <summary>
    ''' CreateSubKey opens the key if it already exists and creates it otherwise, so saving works on
    ''' a first run.
    ''' </summary>
    Public Function WriteSettings(hKey As RegistryHive, RegKey As String) As Boolean
        EnterMethod()
        Dim objReg As RegistryKey
        Select Case hKey
            Case RegistryHive.ClassesRoot
                objReg = My.Computer.Registry.ClassesRoot
            Case RegistryHive.CurrentConfig
                objReg = My.Computer.Registry.CurrentConfig
            Case RegistryHive.CurrentUser
                objReg = My.Computer.Registry.CurrentUser
            Case RegistryHive.LocalMachine
                objReg = My.Computer.Registry.LocalMachine
            Case RegistryHive.PerformanceData
                objReg = My.Computer.Registry.PerformanceData
            Case RegistryHive.Users
                objReg = My.Computer.Registry.Users
            Case Else
                ExitMethod("Invalid hKey")
                Return False
        End Select
        If RegKey = "" Then
            ExitMethod("Invalid reg key")
            Return False
        Else
            objReg = objReg.CreateSubKey(RegKey, RegistryKeyPermissionCheck.ReadWriteSubTree)

            'Update the AdvancedSettingsString if it's a Standard mode
            If SettingsMode = SQLSettingsMode.Standard Then
                UpdateAdvancedString()
            End If

            'Save all of this in the SQLConnection
            If SQLEnabled Then
                ' The top-level SQLServerConnection value is the same one ReadSettings falls back
                ' to when the SQLConnection subkey is absent.
                objReg.SetValue("SQLServerConnection", AdvancedSettingsString, RegistryValueKind.String)
            Else
                ' DeleteValue throws when the value does not exist. The error is only logged, and
                ' saving carries on.
                Try
                    'Delete the connection string if SQL is disabled
                    objReg.DeleteValue("SQLServerConnection")
                Catch ex As Exception
                    Append("Error deleting reg: " & ex.Message, DebugMode.Normal, DebugIndent.None)
                End Try
            End If

            'Save the SQLConnection settings
            Dim objParentKey As RegistryKey = objReg
            ' The subkey is opened before its parent is closed. The parent handle is not used
            ' after this.
            objReg = objReg.CreateSubKey("SQLConnection", RegistryKeyPermissionCheck.ReadWriteSubTree)
            objParentKey.Close()
            ' Booleans and enums are written as DWord numbers and read back with Val or CInt in
            ' ReadSettings.
            objReg.SetValue("SQLEnabled", SQLEnabled, RegistryValueKind.DWord)
            objReg.SetValue("SettingsMode", SettingsMode, RegistryValueKind.DWord)
            objReg.SetValue("ServerNameInstance", ServerNameInstance, RegistryValueKind.String)
            objReg.SetValue("AuthenticationMode", AuthenticationMode, RegistryValueKind.DWord)
            objReg.SetValue("LoginName", LoginName, RegistryValueKind.String)
            objReg.SetValue("Password", Password, RegistryValueKind.String)
            objReg.SetValue("AdditionalParameters", AdditionalParameters, RegistryValueKind.String)
            objReg.SetValue("AdvancedSettingsString", AdvancedSettingsString, RegistryValueKind.String)

            objReg.Close()
            ExitMethod()
            Return True
        End If
    End Function

    ''' <summary>
    ''' Copies the fields one by one. The new object's constructor has already set its own defaults,
    ''' and every field it set is overwritten here.
    ''' </summary>
    Public Function Copy() As SQLConnSettings
        EnterMethod()
        Dim newSettings As New SQLConnSettings
        With newSettings
            .SQLEnabled = SQLEnabled
            .SettingsMode = SettingsMode
            .ServerNameInstance = ServerNameInstance
            .ServerVersion = ServerVersion
            .AuthenticationMode = AuthenticationMode
            .LoginName = LoginName
            .Password = Password
            .AdditionalParameters = AdditionalParameters
            ' SettingsMode is copied first, because UpdateAdvancedString on the copy returns early
            ' unless the copy is in Standard mode.
            If SettingsMode = SQLSettingsMode.Standard Then
                .UpdateAdvancedString()
            Else
                ' In Advanced mode this goes through the parsing setter, which can reset the
                ' copy's mode and fields from the string itself.
                .AdvancedSettingsString = AdvancedSettingsString
            End If
        End With
        ExitMethod()
        Return newSettings
    End Function


    ''' <summary>
    ''' Returns False and leaves the string untouched in Advanced mode. For server PC\SQLEXPRESS
    ''' with SQL login sa/x and no extra parameters it builds "Data
    ''' Source=PC\SQLEXPRESS;uid=sa;Pwd=x;Persist Security Info=False;". With Windows authentication
    ''' it builds "Data Source=PC\SQLEXPRESS;Integrated Security=SSPI;Persist Security Info=False;".
    ''' </summary>
    Public Function UpdateAdvancedString() As Boolean
        EnterMethod()
        Dim strResult As String
        If SettingsMode = SQLSettingsMode.Advanced Then
            ExitMethod("Settings is advanced")
            Return False
        End If
        Dim sbResult As New StringBuilder()
        ' AppendKeyValuePair adds the separating semicolon between pairs itself and quotes values
        ' that need it, so the trailing ";" is appended by hand afterwards.
        DbConnectionStringBuilder.AppendKeyValuePair(sbResult, "Data Source", ServerNameInstance)
        If AuthenticationMode = SQLAuthMode.SQLServer Then
            DbConnectionStringBuilder.AppendKeyValuePair(sbResult, "uid", LoginName)
            DbConnectionStringBuilder.AppendKeyValuePair(sbResult, "Pwd", Password)
            sbResult.Append(";")
            strResult = sbResult.ToString()
        Else
            sbResult.Append(";")
            strResult = sbResult.ToString()
            strResult &= "Integrated Security=SSPI;"
        End If
        ' A terminating semicolon is added only when missing, so "Connect Timeout=30" and "Connect
        ' Timeout=30;" both produce a single separator before RequiredParameters.
        If AdditionalParameters.Trim.Length > 0 Then
            strResult &= AdditionalParameters
            If Not AdditionalParameters.EndsWith(";") Then
                strResult &= ";"
            End If
        End If
        strResult &= RequiredParameters
        mstrAdvancedSettingsString = strResult
        ExitMethod()
        Return True
    End Function

    ''' <summary>
    ''' Returns an open connection that the caller owns and must close. Nothing is returned for
    ''' empty settings or for any error while building or opening it.
    ''' </summary>
    Public Function GetConnection(Optional DatabaseName As String = "", Optional SilentMode As Boolean = False) As SqlConnection
        EnterMethod()
        'Used to establish a connection using the currently configured settings

        Dim newConnection As SqlConnection

        'Make sure that the AdvancedSettingsString is updated
        UpdateAdvancedString()

        'Return nothing if the connection settings are empty
        If mstrAdvancedSettingsString.Trim.Length = 0 Then
            ExitMethod("Advanced Settings is empty")
            Return Nothing
        End If

        Try
            ' The database name is appended only to this connection's string and never stored in
            ' the settings.
            newConnection = New SqlClient.SqlConnection(ConnectionStringWithCatalog(DatabaseName))
            newConnection.Open()

            ExitMethod()
            Return newConnection
        Catch ex As Exception
            ExitMethod(ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens and immediately disposes a connection. Failures are logged and reported only as False.
    ''' </summary>
    Public Function TestConnection(Optional DatabaseName As String = "", Optional TimeoutSecs As Integer = 15, Optional SilentMode As Boolean = False) As Boolean
        'Used to test a connection as configured

        EnterMethod()
        UpdateAdvancedString()
        If AdvancedSettingsString.Length = 0 Then
            ExitMethod("Advanced Settings is empty")
            Return False
        End If

        Try
            Using newConnection = New SqlConnection(ConnectionStringWithCatalog(DatabaseName))
                newConnection.Open()
            End Using
            TestConnection = True
        Catch ex As Exception
            TestConnection = False
            Append("TestConnection failed: " & ex.Message, DebugMode.Normal, DebugIndent.None)
        End Try
        ExitMethod()
    End Function

    ''' <summary>
    ''' Appends Initial Catalog to the stored settings string. An empty or Nothing name is still
    ''' appended, with an empty value.
    ''' </summary>
    Private Function ConnectionStringWithCatalog(DatabaseName As String) As String
        Dim sbConnect As New StringBuilder(mstrAdvancedSettingsString)
        DbConnectionStringBuilder.AppendKeyValuePair(sbConnect, "Initial Catalog", If(DatabaseName, ""))
        Return sbConnect.ToString()
    End Function

    ''' <summary>
    ''' Disabled settings always count as valid. Standard mode needs a server name, a nonzero
    ''' version and, for SQL authentication, a login name. Advanced mode needs only a non-blank
    ''' string.
    ''' </summary>
    Public Function CheckSettingsValid() As Boolean
        EnterMethod()
        CheckSettingsValid = True
        If SQLEnabled Then
            If SettingsMode = SQLSettingsMode.Standard Then
                If ServerNameInstance.Trim.Length = 0 Then CheckSettingsValid = False
                ' Catches a version of 0, which is neither declared SQLVersion value, for example
                ' from an integer assigned through CInt.
                If ServerVersion = 0 Then CheckSettingsValid = False
                Select Case AuthenticationMode
                    Case SQLAuthMode.SQLServer
                        If LoginName.Trim.Length = 0 Then CheckSettingsValid = False
                    Case SQLAuthMode.Windows
                    Case Else
                        CheckSettingsValid = False
                End Select
            Else
                'Advanced
                If AdvancedSettingsString.Trim.Length = 0 Then CheckSettingsValid = False
            End If
        End If
        ExitMethod()
    End Function

    ''' <summary>
    ''' The getter returns the stored string as it is. The setter parses the connection string into
    ''' the Standard fields and decides the mode and enabled state.
    ''' </summary>
    Public Property AdvancedSettingsString As String
        Get
            Return mstrAdvancedSettingsString
        End Get
        Set(value As String)
            Dim Pos As Integer
            EnterMethod(value)
            Dim blnEnabled As Boolean
            Dim ServerFound As Boolean
            ' A non-empty string enables SQL. Authentication defaults to SQLServer unless an
            ' Integrated Security entry says otherwise.
            If value.Length > 0 Then
                blnEnabled = True
                AuthenticationMode = SQLAuthMode.SQLServer
                Dim ConnParts() As String = Split(value, ";")
                Dim i As Integer
                Dim Val As String
                Dim ConnKey As String

                ServerFound = False
                For i = 0 To ConnParts.GetUpperBound(0)
                    ' Pos is the position used to take the value text after the key. When it is 0
                    ' the part has no value, and Val is empty.
                    ConnKey = ParseLine(ConnParts(i), 1, "=", Pos, True, True)
                    If Pos <> 0 Then Val = Mid(ConnParts(i), Pos + 1) Else Val = ""
                    ' Each recognised key is blanked in ConnParts, so only unrecognised parts
                    ' survive into AdditionalParameters below.
                    Select Case ConnKey.ToLower
                        Case "data source"
                            ServerFound = True
                            ServerNameInstance = Val
                            ConnParts(i) = ""
                        Case "integrated security"
                            Dim IsSSPI As Boolean
                            ' "true" or "false" parse and choose the mode directly. Any
                            ' unparseable value such as "SSPI" selects Windows authentication.
                            If Boolean.TryParse(Val, IsSSPI) Then
                                AuthenticationMode = If(IsSSPI, SQLAuthMode.Windows, SQLAuthMode.SQLServer)
                            Else
                                AuthenticationMode = SQLAuthMode.Windows
                            End If
                            ConnParts(i) = ""
                        Case "uid", "user id"
                            LoginName = Val
                            ConnParts(i) = ""
                        Case "pwd", "password"
                            Password = Val
                            ConnParts(i) = ""
                        ' Dropped because UpdateAdvancedString always appends RequiredParameters,
                        ' which would otherwise appear twice.
                        Case "persist security info"
                            ConnParts(i) = ""
                        Case "datatypecompatibility"
                            ConnParts(i) = ""
                    End Select
                Next i

                ' A server name is required to treat the string as Standard. Without one, the
                ' fields stay as they were and the raw string is used as it is in Advanced mode.
                If ServerFound Then
                    ' The mode is set to Standard before the rebuild, because UpdateAdvancedString
                    ' does nothing in Advanced mode.
                    SettingsMode = SQLSettingsMode.Standard
                    AdditionalParameters = ""
                    For i = 0 To ConnParts.GetUpperBound(0)
                        ' Empty parts, such as the one Split produces after a trailing semicolon,
                        ' are skipped. Initial Catalog is left out because the database is
                        ' supplied per connection by ConnectionStringWithCatalog.
                        If ConnParts(i) > "" Then
                            If Not ConnParts(i).ToLower.StartsWith("initial catalog") Then
                                AdditionalParameters = AdditionalParameters & ConnParts(i) & ";"
                            End If
                        End If
                    Next i
                    UpdateAdvancedString()
                Else
                    SettingsMode = SQLSettingsMode.Advanced
                End If
            Else
                blnEnabled = False
            End If
            SQLEnabled = blnEnabled
            ' The stored string ends up as the value given, replacing the one UpdateAdvancedString
            ' just built from the parsed fields.
            mstrAdvancedSettingsString = value
            ExitMethod()
        End Set
    End Property

    ''' <summary>
    ''' Appended at the end of every string built in Standard mode.
    ''' </summary>
    Public ReadOnly Property RequiredParameters As String
        Get
            Return "Persist Security Info=False;"
        End Get
    End Property

    ''' <summary>
    ''' Standard mode gives a short summary such as "SQL Server:PC\SQLEXPRESS, Windows
    ''' Authentication". Advanced mode returns the whole stored string.
    ''' </summary>
    Public ReadOnly Property Description() As String
        Get
            If SettingsMode = SQLSettingsMode.Standard Then
                Dim strDescription As String = "SQL Server:" & ServerNameInstance
                Select Case AuthenticationMode
                    Case SQLAuthMode.SQLServer
                        strDescription &= ", Login name:" & LoginName
                    Case Else
                        strDescription &= ", Windows Authentication"
                End Select
                Return strDescription
            Else
                'Advanced
                Return AdvancedSettingsString
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the machine name in upper case with an instance suffix, for example
    ''' "MYPC\SQLExpress". The suffix depends on the same machine-wide preference value that
    ''' ReadSettings and New consult.
    ''' </summary>
    Public Function GetDefaultServerInstance() As String
        'Returns the default server 
        If Val(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\GaldeLio\PreferPrinoVikSQL", "", 0)) > 0 Then
            Return My.Computer.Name.ToUpper & "\PrinoVikSQL"
        End If
        Return My.Computer.Name.ToUpper & "\SQLExpress"
    End Function

    ''' <summary>
    ''' A missing or non-numeric preference value makes Val return 0, which selects the 2008
    ''' version.
    ''' </summary>
    Public Sub New()
        'Always use the PrinoVikSQL instance (if the PreferPrinoVikSQL key is enabled) whe
        '    when the SQLServerSettings class is intitalized with default values
        If Val(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\GaldeLio\PreferPrinoVikSQL", "", 0)) > 0 Then
            ServerVersion = SQLVersion.v2012
        Else
            ServerVersion = SQLVersion.v2008
        End If
        SQLEnabled = True
        SettingsMode = SQLSettingsMode.Standard
        AuthenticationMode = SQLAuthMode.Windows
        mstrAdditionalParameters = ""
        mstrAdvancedSettingsString = ""
        LoginName = ""
        Password = ""
        ServerNameInstance = ""
        ' Builds the string from the empty server name, so a freshly created object already has a
        ' non-empty AdvancedSettingsString and is in Standard mode.
        UpdateAdvancedString()
    End Sub
End Class
