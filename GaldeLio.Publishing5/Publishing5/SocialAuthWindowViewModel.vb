' View model for a social authorisation window. It wraps a SocialAuth model and exposes an info
' label text and a PIN entry, and each of these raises PropertyChanged with its own name when its
' value changes.
Imports System.ComponentModel

Namespace Publishing5
Public Class SocialAuthWindowViewModel
    Implements INotifyPropertyChanged

    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private _Model As SocialAuth

    Public Property Model() As SocialAuth
        Get
            Return _Model
        End Get
        Set(ByVal theModel As SocialAuth)
            ' While the stored model is Nothing, any assignment goes through and notifies, even
            ' when the new value is also Nothing; otherwise Equals decides, so setting an equal
            ' model raises nothing.
            If _Model Is Nothing OrElse Not _Model.Equals(theModel) Then
                _Model = theModel
                NotifyPropertyChanged("Model")
            End If
        End Set
    End Property

    Public Sub New(ByVal theModel As SocialAuth)
        Me.Model = theModel
    End Sub


    Private _InfoLabelText As String
    Public Property InfoLabelText() As String
        Get
            Return _InfoLabelText
        End Get
        Set(ByVal theText As String)
            ' Same rule as Model: String.Equals compares ordinally, so only a real text change, or
            ' any assignment while the field is still Nothing, notifies bindings.
            If _InfoLabelText Is Nothing OrElse Not _InfoLabelText.Equals(theText) Then
                _InfoLabelText = theText
                NotifyPropertyChanged("InfoLabelText")
            End If
        End Set
    End Property
    Private _PinNumber As String
    Public Property PinNumber() As String
        Get
            Return _PinNumber
        End Get
        Set(ByVal theText As String)
            If _PinNumber Is Nothing OrElse Not _PinNumber.Equals(theText) Then
                _PinNumber = theText
                NotifyPropertyChanged("PinNumber")
            End If
        End Set
    End Property

End Class
End Namespace
