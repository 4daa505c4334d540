' Holds a Mixcloud access token as serialisable publish settings. Any change to the token marks
' the settings as edited, and authentication counts as present only when the token is not blank.
Imports System.Runtime.Serialization

Namespace Publishing5.Mixcloud
  <DataContract>
  Public Class MixcloudSettings
    Inherits PublishSettingsBase

#Region "Properties"
    Private _AccessToken As String = ""
    ''' <summary>
    ''' With EmitDefaultValue False, the member is left out of serialised output when the token is
    ''' Nothing.
    ''' </summary>
    <DataMember(EmitDefaultValue:=False)>
    Public Property AccessToken() As String
      Get
        Return _AccessToken
      End Get
      Set(value As String)
        If Not String.Equals(_AccessToken, value) Then
          _AccessToken = value
          IsEdited = True
        End If
      End Set
    End Property
#End Region

#Region "Private Methods"
    Public Overrides ReadOnly Property HasAuthenticationDetails As Boolean
      Get
        Return Not String.IsNullOrWhiteSpace(_AccessToken)
      End Get
    End Property
#End Region

#Region "Public Methods"
    Public Overrides Sub ClearAuthentication()
      ' Clearing goes through the property setter rather than the field, so the settings are
      ' marked edited when a token was present.
      Me.AccessToken = Nothing
    End Sub
#End Region

  End Class
End Namespace
