Option Strict On
Option Explicit On

Namespace My

  'The monitor's user settings (Settings.settings): whether to load the last catalogue at start,
  'and which catalogue that was.
  Partial Friend NotInheritable Class MySettings
    Inherits Global.System.Configuration.ApplicationSettingsBase

    Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

#Region "My.Settings Auto-Save Functionality"
    Private Shared addedHandler As Boolean

    Private Shared addedHandlerLockObject As New Object

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>
    Private Shared Sub AutoSaveSettings(sender As Global.System.Object, e As Global.System.EventArgs)
      If My.Application.SaveMySettingsOnExit Then
        My.Settings.Save()
      End If
    End Sub
#End Region

    Public Shared ReadOnly Property [Default]() As MySettings
      Get
        If Not addedHandler Then
          SyncLock addedHandlerLockObject
            If Not addedHandler Then
              AddHandler My.Application.Shutdown, AddressOf AutoSaveSettings
              addedHandler = True
            End If
          End SyncLock
        End If
        Return defaultInstance
      End Get
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(),
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.Configuration.DefaultSettingValueAttribute("True")>
    Public Property LoadLastCatalogueFile() As Boolean
      Get
        Return CType(Me("LoadLastCatalogueFile"), Boolean)
      End Get
      Set
        Me("LoadLastCatalogueFile") = Value
      End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(),
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.Configuration.DefaultSettingValueAttribute("")>
    Public Property LastCatalogueFile() As String
      Get
        Return CType(Me("LastCatalogueFile"), String)
      End Get
      Set
        Me("LastCatalogueFile") = Value
      End Set
    End Property
  End Class
End Namespace

Namespace My

  <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),
   Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
   Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>
  Friend Module MySettingsProperty

    <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>
    Friend ReadOnly Property Settings() As Global.GaldeLio.My.MySettings
      Get
        Return Global.GaldeLio.My.MySettings.Default
      End Get
    End Property
  End Module
End Namespace
