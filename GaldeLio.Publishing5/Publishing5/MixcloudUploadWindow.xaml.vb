' WPF dialog where the user prepares a Mixcloud upload. Its commands each open a modal
' MixcloudSectionWindow to add, edit or delete track and chapter sections, and the account can be
' switched through the MixcloudPublisher passed to the constructor. Section changes land in
' ViewModel.PublishItem.Sections, so the caller must assign ViewModel before the section commands
' or the OK button are used. OK closes the dialog with a True result only after the publish item
' passes both validations; otherwise the error is shown and the window stays open.
Imports System.ComponentModel
Imports System.Windows
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Persistency
Imports GaldeLio.Publishing5.Mixcloud
Imports Prism

Namespace Publishing5
Public Class MixcloudUploadWindow
    Inherits Window
    Implements INotifyPropertyChanged

#Region "Properties"

    ''' <summary>
    ''' Raises PropertyChanged for the given name; passing Nothing tells WPF bindings that every
    ''' property on the window may have changed.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private _MixcloudPublisher As MixcloudPublisher

    Public Property MixcloudPublisher As MixcloudPublisher
        Get
            Return _MixcloudPublisher
        End Get
        Set(value As MixcloudPublisher)
            _MixcloudPublisher = value
        End Set
    End Property

    Private _ViewModel As MixcloudUploadViewModel
    Public Property ViewModel As MixcloudUploadViewModel
        Get
            Return _ViewModel
        End Get
        Set(value As MixcloudUploadViewModel)
            _ViewModel = value
            ' Nothing is passed so that every binding on the window re-reads, because replacing
            ' the view model changes everything beneath it.
            NotifyPropertyChanged(Nothing)
        End Set
    End Property

#End Region

#Region "Commands"

    Private _ChangeAccountCommand As Commands.DelegateCommand
    Public Property ChangeAccountCommand() As Commands.DelegateCommand
        Get
            Return _ChangeAccountCommand
        End Get
        Set(ByVal value As Commands.DelegateCommand)
            _ChangeAccountCommand = value
        End Set
    End Property
    Private _AddSectionCommand As Commands.DelegateCommand(Of MixcloudUploadSection)
    Public Property AddSectionCommand() As Commands.DelegateCommand(Of MixcloudUploadSection)
        Get
            Return _AddSectionCommand
        End Get
        Set(ByVal value As Commands.DelegateCommand(Of MixcloudUploadSection))
            _AddSectionCommand = value
        End Set
    End Property
    Private _EditSectionCommand As Commands.DelegateCommand(Of MixcloudUploadSection)
    Public Property EditSectionCommand() As Commands.DelegateCommand(Of MixcloudUploadSection)
        Get
            Return _EditSectionCommand
        End Get
        Set(ByVal value As Commands.DelegateCommand(Of MixcloudUploadSection))
            _EditSectionCommand = value
        End Set
    End Property
    Private _DeleteSectionCommand As Commands.DelegateCommand(Of MixcloudUploadSection)
    Public Property DeleteSectionCommand() As Commands.DelegateCommand(Of MixcloudUploadSection)
        Get
            Return _DeleteSectionCommand
        End Get
        Set(ByVal value As Commands.DelegateCommand(Of MixcloudUploadSection))
            _DeleteSectionCommand = value
        End Set
    End Property

#End Region

#Region "Constructors"

    Public Sub New(publisher As MixcloudPublisher)

        ' The commands are created before InitializeComponent so the XAML bindings find them on
        ' their first read, since these properties raise no PropertyChanged.
        Me.ChangeAccountCommand = New Commands.DelegateCommand(AddressOf ChangeAccountAsync)
        ' The command parameter is ignored here, and a new section always starts empty.
        Me.AddSectionCommand = New Commands.DelegateCommand(Of MixcloudUploadSection)(Sub(s) AddItemSection())
        Me.EditSectionCommand = New Commands.DelegateCommand(Of MixcloudUploadSection)(AddressOf EditItemSection)
        Me.DeleteSectionCommand = New Commands.DelegateCommand(Of MixcloudUploadSection)(AddressOf DeleteItemSection)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.MixcloudPublisher = publisher

    End Sub

    Private Async Sub ChangeAccountAsync()
        ' No is the default button and any answer other than No carries on, so only an explicit
        ' Yes changes the account.
        If MessageBox.Show("Do you want to change which Mixcloud account you are publishing to ?", GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) <> MessageBoxResult.No Then
            ' The stored authentication is cleared first, so the check below starts without the
            ' previous account's details.
            Call TryCast(Me?.MixcloudPublisher?.Settings, MixcloudSettings)?.ClearAuthentication()
            MixcloudPublisher.ParentElement = Me
            Try
                Await MixcloudPublisher.CheckIsAuthorisedAsync(False)
            Catch ex As Exception
                ' An Async Sub has no caller that can observe its failures, so an authorisation
                ' error is only written to the debug log.
                ___BRDebug.Append(ex.Message)
            End Try
        End If
    End Sub

#End Region

#Region "Button Handlers"

    ''' <summary>
    ''' Works on a copy so that cancelling the dialog leaves the original untouched; the five fields
    ''' are written back only when ShowDialog returns True, and a Nothing result counts as a cancel.
    ''' </summary>
    Private Sub EditItemSection(section As MixcloudUploadSection)

        If section Is Nothing Then Return

        Dim _MixcloudSectionWindow As New MixcloudSectionWindow With {.Owner = Me}

        ' Take a copy of this section
        Dim _TempSection As New MixcloudUploadSection
        With _TempSection
            .ArtistName = section.ArtistName
            .ChapterName = section.ChapterName
            .TrackTitle = section.TrackTitle
            .StartDate = section.StartDate
            .IsChapter = section.IsChapter
        End With

        _MixcloudSectionWindow.ViewModel = New MixcloudUploadSectionViewModel(_TempSection)
        If _MixcloudSectionWindow.ShowDialog Then
            ' Update this section
            With section
                .ArtistName = _TempSection.ArtistName
                .ChapterName = _TempSection.ChapterName
                .TrackTitle = _TempSection.TrackTitle
                .StartDate = _TempSection.StartDate
                .IsChapter = _TempSection.IsChapter
            End With
        End If

    End Sub

    ''' <summary>
    ''' Asks for confirmation using the chapter or track name, e.g. a chapter named Intro gives "Do
    ''' you want to delete the Chapter 'Intro' ?", and removes the section only on Yes.
    ''' </summary>
    Private Sub DeleteItemSection(section As MixcloudUploadSection)
        If section Is Nothing Then Return

        Dim _Message As String
        If section.IsChapter Then
            _Message = $"Do you want to delete the Chapter '{section.ChapterName}' ?"
        Else
            _Message = $"Do you want to delete the Track '{section.TrackTitle}' ?"
        End If
        If MessageBox.Show(_Message, GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
            ViewModel.PublishItem.Sections.Remove(section)
        End If

    End Sub

    ''' <summary>
    ''' Opens the section dialog on a fresh section and appends that dialog's section to the list
    ''' only when the dialog is accepted.
    ''' </summary>
    Private Sub AddItemSection()

        Dim _MixcloudSectionWindow As New MixcloudSectionWindow With {.Owner = Me}

        _MixcloudSectionWindow.ViewModel = New MixcloudUploadSectionViewModel(New MixcloudUploadSection)
        If _MixcloudSectionWindow.ShowDialog Then
            ViewModel.PublishItem.Sections.Add(_MixcloudSectionWindow.ViewModel.Section)
        End If

    End Sub

    ''' <summary>
    ''' Validate runs first and ValidateAudioFile second; if either throws, DialogResult is skipped,
    ''' the exception text is shown and the window stays open for correction.
    ''' </summary>
    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        Try
            ViewModel.PublishItem.Validate()
            ViewModel.PublishItem.ValidateAudioFile(False)
            Me.DialogResult = True
        Catch ex As Exception
            MessageBox.Show(ex.Message, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End Try
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
        Try
            Me.DialogResult = False
        Catch ex As Exception
            ' Do Nothing as sometimes there is no parent window
        End Try
    End Sub

#End Region

#Region "General Window Handlers"

#Region "Date Picker"

    ''' <summary>
    ''' On a drop, limits the picker to the range from midnight tomorrow to midnight one year ahead;
    ''' at 15:30 on some day D, the minimum becomes 00:00 on D+1 and the maximum 00:00 on D one year
    ''' later.
    ''' </summary>
    Private Sub PublishDatePicker_Drop(sender As System.Object, e As System.Windows.DragEventArgs) Handles PublishDatePicker.Drop
        Dim _Future As Date = Now.AddDays(1)
        PublishDatePicker.Minimum = New Date(_Future.Year, _Future.Month, _Future.Day, 0, 0, 0)
        _Future = Now.AddYears(1)
        PublishDatePicker.Maximum = New Date(_Future.Year, _Future.Month, _Future.Day, 0, 0, 0)
    End Sub

#End Region

#Region "Various Standard Events"

    Private Sub MixcloudUploadWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        ' WPF formats bound dates and numbers as en-US by default, so the window's language is set
        ' to the current thread culture.
        Language = System.Windows.Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)

        HelperWpf.RemoveWindowControlBoxes(Me)

    End Sub

#End Region

#End Region

End Class
End Namespace
