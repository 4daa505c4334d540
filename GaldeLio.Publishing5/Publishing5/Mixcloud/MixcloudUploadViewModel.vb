' Backs an upload form by writing straight into a MixcloudUpload item: commands pick a picture or
' audio file through open-file dialogs, and add or remove tags. The item is held WithEvents, so
' its PropertyChanged notifications are passed on as changes to the enable-state properties that
' buttons bind to. The constructor must supply the item before any command or state property is
' used, since those read it directly.
Imports System.ComponentModel
Imports GaldeLio.Common5
Imports Microsoft.Win32
Imports Prism.Commands

Namespace Publishing5.Mixcloud
Public Class MixcloudUploadViewModel
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' Upper limit on tag count; AddTag returns before prompting once the item holds exactly this
    ''' many tags.
    ''' </summary>
    Private Const MAX_TAGS As Integer = 5
#Region "Commands"

    Public Property BrowsePictureFileCommand As DelegateCommand = New DelegateCommand(AddressOf BrowsePictureFile)

    Private Sub BrowsePictureFile()
        Dim dlg = New OpenFileDialog
        dlg.Filter = "Supported image formats (*.bmp, *.jpg, *.jpeg, *.gif, *.png)|*.bmp;*.jpg;*.jpeg;*.gif;*.png"
        dlg.CheckFileExists = True
        dlg.Multiselect = False
        dlg.Title = "Select Picture file"
        ' ShowDialog returns a nullable Boolean, and a cancelled dialog counts as False, so the
        ' item keeps its previous file name.
        If dlg.ShowDialog Then PublishItem.PictureFilename = dlg.FileName
    End Sub

    Public Property BrowseAudioFileCommand As DelegateCommand = New DelegateCommand(AddressOf BrowseAudioFile)

    Private Sub BrowseAudioFile()
        Dim dlg = New OpenFileDialog
        dlg.Filter = "Supported audio formats (*.wav, *.mp2, *.mp3, *.aac, *.m4a, *.mp4, *.ogg)|*.wav;*.mp2;*.mp3;*.aac;*.m4a;*.mp4;*.ogg"
        dlg.CheckFileExists = True
        dlg.Multiselect = False
        dlg.Title = "Select Audio file"
        If dlg.ShowDialog Then PublishItem.AudioFile = dlg.FileName
    End Sub

    Public Property AddTagCommand As DelegateCommand = New DelegateCommand(AddressOf AddTag)

    Public Property RemoveTagCommand As DelegateCommand(Of String) = New DelegateCommand(Of String)(AddressOf RemoveTag)
    ''' <summary>
    ''' Removes the tag passed as the command parameter, and does nothing while no item is loaded.
    ''' </summary>
    Private Sub RemoveTag(obj As String)
        If _Item IsNot Nothing Then
            _Item.Tags.Remove(obj)
        End If
    End Sub

    Private Sub AddTag()
        If _Item.Tags.Count = MAX_TAGS Then Exit Sub
        Dim ibox As New GoodInputbox
        Dim params = New GoodInputBoxParams
        params.MaxAnswerLength = 50
        params.ValidChars = GoodInputBoxParams.ValidCharsEnum.aAllCharacters
        ibox.PromptText = "Enter the name for the new tag:"
        ibox.Parameters = params
        If ibox.ShowDialog Then
            Dim newItem = ibox.AnswerText.Trim
            If Not String.IsNullOrWhiteSpace(newItem) Then
                'Check for duplicates
                Dim str = _Item.Tags.Where(Function(x) String.Compare(x.Trim, ibox.AnswerText.Trim, True) = 0).FirstOrDefault
                If str Is Nothing Then
                    _Item.Tags.Add(ibox.AnswerText.Trim)
                End If
            End If
        End If
    End Sub

#End Region
    'The _Item reference should be set to WithEvents so that we can catch PropertyChanges.
    Public Sub New(ByVal theItem As MixcloudUpload)
        ' Assigning through the property setter hooks the item's events and raises the PublishItem
        ' notification.
        PublishItem = theItem
    End Sub

    Private WithEvents _Item As MixcloudUpload

    Public Property PublishItem As MixcloudUpload
        Get
            Return _Item
        End Get
        Set(value As MixcloudUpload)
            'If we have already loaded this record, then don't reload it
            If _Item IsNot Nothing AndAlso _Item.Equals(value) Then
                ' An equal item keeps the current reference and event hookup, and raises no
                ' notification.
                Exit Property
            End If
            _Item = value
            NotifyPropertyChanged("PublishItem")
        End Set
    End Property

    'Properties to control the enable state of buttons
    Public ReadOnly Property CanEditSection As Boolean
        Get
            ' Both section buttons follow the same flag, so they enable and disable together.
            Return _Item.HasSections
        End Get
    End Property
    Public ReadOnly Property CanDeleteSection As Boolean
        Get
            Return _Item.HasSections
        End Get
    End Property
    Public ReadOnly Property ProAccountChildControlIsEnabled As Boolean
        Get
            Return _Item.IsProAccount
        End Get
    End Property

    ''' <summary>
    ''' Turns item changes into notifications for the derived properties above, so bindings re-read
    ''' them; other property names are ignored.
    ''' </summary>
    Private Sub _Item_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _Item.PropertyChanged
        Select Case e.PropertyName
            Case "IsProAccount"
                NotifyPropertyChanged("ProAccountChildControlIsEnabled")
            Case "HasSections"
                NotifyPropertyChanged("CanDeleteSection")
                NotifyPropertyChanged("CanEditSection")
        End Select
    End Sub

End Class
End Namespace
