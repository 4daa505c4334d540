Imports System.ComponentModel

Namespace Publishing5.Mixcloud
  ''' <summary>
  ''' The edit buffer of the section window: a copy of one section's fields, written back to
  ''' Section by the window's OK.
  ''' </summary>
  Public Class MixcloudUploadSectionViewModel
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Read once, in New, to fill the fields below. Nothing in this class writes to it, so edits
    ''' stay in the fields until other code copies them back.
    ''' </summary>
    Public ReadOnly Property Section As MixcloudUploadSection

    Private _IsChapter As Boolean
    Private _ChapterName As String
    Private _ArtistName As String
    Private _TrackTitle As String
    Private _StartDate As DateTime

    ''' <summary>
    ''' Takes a snapshot of the section's values, so later changes on either side are not seen by
    ''' the other.
    ''' </summary>
    Public Sub New(section As MixcloudUploadSection)
      Me.Section = section
      _IsChapter = section.IsChapter
      _ChapterName = section.ChapterName
      _ArtistName = section.ArtistName
      _TrackTitle = section.TrackTitle
      _StartDate = section.StartDate
    End Sub

    ''' <summary>
    ''' ByRef lets one helper update any backing field. Equal values are neither stored nor raised,
    ''' so setting ArtistName from "A" to "A" raises nothing, while Nothing to "" counts as a
    ''' change.
    ''' </summary>
    Private Sub SetField(Of T)(ByRef field As T, value As T, propName As String)
      If Not Object.Equals(field, value) Then
        field = value
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
      End If
    End Sub

    Public Property IsChapter As Boolean
      Get
        Return _IsChapter
      End Get
      Set(value As Boolean)
        ' NameOf keeps the event's property name in step with a rename.
        SetField(_IsChapter, value, NameOf(IsChapter))
      End Set
    End Property

    Public Property ChapterName As String
      Get
        Return _ChapterName
      End Get
      Set(value As String)
        SetField(_ChapterName, value, NameOf(ChapterName))
      End Set
    End Property

    Public Property ArtistName As String
      Get
        Return _ArtistName
      End Get
      Set(value As String)
        SetField(_ArtistName, value, NameOf(ArtistName))
      End Set
    End Property

    Public Property TrackTitle As String
      Get
        Return _TrackTitle
      End Get
      Set(value As String)
        SetField(_TrackTitle, value, NameOf(TrackTitle))
      End Set
    End Property

    Public Property StartDate As DateTime
      Get
        Return _StartDate
      End Get
      Set(value As DateTime)
        ' DateTime equality compares ticks and ignores Kind, so a value that differs only in Kind
        ' is not stored.
        SetField(_StartDate, value, NameOf(StartDate))
      End Set
    End Property

  End Class
End Namespace
