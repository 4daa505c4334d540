' Code-behind for a dialog that edits one section, either a chapter or a track, through a view
' model assigned before the dialog is shown. OK copies the edited values onto a scratch section
' and validates that first, so the view model's Section changes only when the values pass. Cancel
' closes without touching it.
Imports System.ComponentModel
Imports GaldeLio.Publishing5.Mixcloud

Namespace Publishing5
Public Class MixcloudSectionWindow
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click

        Try
            ' The scratch section carries the edits, so a failed check leaves the real section as
            ' it was.
            Dim tempSec As New MixcloudUploadSection With _
                                {
                                    .IsChapter = ViewModel.IsChapter,
                                    .ChapterName = ViewModel.ChapterName,
                                    .ArtistName = ViewModel.ArtistName,
                                    .TrackTitle = ViewModel.TrackTitle,
                                    .StartDate = ViewModel.StartDate
                                }
            tempSec.Validate()

            'All is okay
            If ViewModel.IsChapter Then
                ' A section holds either chapter or track data, and the unused fields are blanked
                ' so stale text from the other kind is not kept.
                ViewModel.Section.ChapterName = ViewModel.ChapterName
                ViewModel.Section.ArtistName = ""
                ViewModel.Section.TrackTitle = ""
            Else
                ViewModel.Section.ChapterName = ""
                ViewModel.Section.ArtistName = ViewModel.ArtistName
                ViewModel.Section.TrackTitle = ViewModel.TrackTitle
            End If
            ViewModel.Section.IsChapter = ViewModel.IsChapter
            ViewModel.Section.StartDate = ViewModel.StartDate
            ' Setting DialogResult closes the window and returns True to the ShowDialog caller.
            DialogResult = True

        Catch ex As Exception
            ' Any exception from building or validating is shown, and the window stays open for
            ' correction.
            MessageBox.Show(ex.Message, GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End Try

    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
        DialogResult = False
    End Sub

    Private Sub MixcloudSectionWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        ' Takes the owner's icon only when an owner was set.
        If Owner IsNot Nothing Then Icon = Owner.Icon
    End Sub

    Private _ViewModel As MixcloudUploadSectionViewModel
    Public Property ViewModel As MixcloudUploadSectionViewModel
        Get
            Return _ViewModel
        End Get
        Set(value As MixcloudUploadSectionViewModel)
            ' Only a different view model replaces the current one and raises the notification.
            If _ViewModel Is Nothing OrElse Not _ViewModel.Equals(value) Then
                _ViewModel = value
                NotifyPropertyChanged("ViewModel")
            End If
        End Set
    End Property

    Private Sub ChapterRadioButton_Click(sender As Object, e As RoutedEventArgs)
        ' Moves focus to the box that the chosen section kind needs first.
        ChapterNameTextBox.Focus()
    End Sub

    Private Sub TrackRadioButton_Click(sender As Object, e As RoutedEventArgs)
        ArtistNameTextbox.Focus()
    End Sub

End Class
End Namespace
