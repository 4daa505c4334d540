' Abstract DataContract base for a publisher's settings. Derived classes report whether
' authentication details are stored and how to clear them, and IsEdited is a plain flag that
' raises no notification.
Imports System.Runtime.Serialization

Namespace Publishing5
<DataContract>
Public MustInherit Class PublishSettingsBase

#Region "properties"

    Private _IsEdited As Boolean

    Public Property IsEdited() As Boolean
        Get
            Return _IsEdited
        End Get
        Set(value As Boolean)
            If Not Me._IsEdited.Equals(value) Then
                Me._IsEdited = value
            End If
        End Set
    End Property

    Public MustOverride ReadOnly Property HasAuthenticationDetails As Boolean

#End Region

#Region "Methods"

    ''' <summary>
    ''' As the title says it..
    ''' </summary>
    Public MustOverride Sub ClearAuthentication()

#End Region

End Class
End Namespace
