' Models one Mixcloud upload: the mix details, tags, scheduling, pro-account options and a list of
' chapter or track sections, each raising PropertyChanged when it changes. Validate checks the
' audio file, picture, publish date and section fields, and records from the extension whether the
' audio needs converting. ValidateAudioFile then opens the audio to estimate the upload size and
' to check that each section starts before the end. ConvertAudioFileAsync reads the flag that only
' Validate sets, so Validate must run first; it either passes the original file through or writes
' a temporary 320 kbit/s MP3. Temporary files are kept in a shared list that Close deletes, and
' sections are re-sorted by start time whenever the collection changes.
Imports System.ComponentModel
Imports System.Windows
Imports GaldeLio.Common5
Imports GaldeLio.Multimedia5

Namespace Publishing5.Mixcloud
  Public Class MixcloudUpload
    Implements IPublishable
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Holds the paths of temporary MP3s written by ConvertAudioFileAsync. A path is added only
    ''' after a successful conversion, and Close deletes each one.
    ''' </summary>
    Private mTempFiles As New List(Of String)

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
      RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

#Region "Properties"
    ''' <summary>
    ''' Starts as Immediately, and is forced back to Immediately whenever IsProAccount becomes
    ''' False.
    ''' </summary>
    Private _PublishTimeType As PublishTimeEnum = PublishTimeEnum.Immediately
    Public Property PublishTimeType() As PublishTimeEnum Implements IPublishable.PublishTimeType
      Get
        Return _PublishTimeType
      End Get
      Set(value As PublishTimeEnum)
        If Not _PublishTimeType.Equals(value) Then
          _PublishTimeType = value
          NotifyPropertyChanged("PublishTimeType")
        End If
      End Set
    End Property

    ''' <summary>
    ''' Stays empty until ConvertAudioFileAsync runs, then holds either the original AudioFile path
    ''' or the temporary MP3 path.
    ''' </summary>
    Private _AudioFileToUpload As String = ""
    ''' <summary>
    ''' Gets the filename of the audio file to upload after any required conversions (eg to MP3)
    ''' </summary>
    Public ReadOnly Property AudioFileToUpload() As String
      Get
        Return _AudioFileToUpload
      End Get
    End Property

    ''' <summary>
    ''' Set only by Validate, from the file extension: True for WAV and MP2, False for every other
    ''' accepted format. It stays False if Validate never ran or verification was off.
    ''' </summary>
    Private _AudioFileRequiresConversion As Boolean
    ''' <summary>
    ''' Returns True if the Audio File is a supported format but requires conversion before upload (eg from WAV to MP3)
    ''' </summary>
    Public ReadOnly Property AudioFileRequiresConversion() As Boolean
      Get
        Return _AudioFileRequiresConversion
      End Get
    End Property

    ''' <summary>
    ''' When False, Validate skips the existence and extension checks and ValidateAudioFile skips
    ''' opening the file, so AudioFileRequiresConversion keeps whatever value it had before.
    ''' </summary>
    Private _DoAudioFileVerification As Boolean = True
    ''' <summary>
    ''' Gets or sets whether the Audio File will be verified. Disable verification before setting AudioFile if you want to 
    ''' set it to an existing URL for editing, or to a generated temp file.
    ''' </summary>
    Public Property DoAudioFileVerification() As Boolean
      Get
        Return _DoAudioFileVerification
      End Get
      Set(value As Boolean)
        _DoAudioFileVerification = value
      End Set
    End Property

    Private _AudioFile As String = ""
    ''' <summary>
    ''' Gets or sets the file to be uploaded in a supported format: WAV, MP2, MP3, AAC, M4A, MP4, OGG.
    ''' </summary>
    Public Property AudioFile() As String Implements IPublishable.AudioFile
      Get
        Return _AudioFile
      End Get
      Set(value As String)
        ' The Is Nothing test guards the Equals call, so a Nothing field is always overwritten and
        ' notified. String.Equals is ordinal and case-sensitive, so changing only the letter case
        ' still notifies.
        If _AudioFile Is Nothing OrElse Not _AudioFile.Equals(value) Then
          _AudioFile = value
          NotifyPropertyChanged("AudioFile")
        End If
      End Set
    End Property


    Private _ShowAudioFilenameEditor As Boolean = True
    Public Property ShowAudioFilenameEditor() As Boolean Implements IPublishable.ShowAudioFilenameEditor
      Get
        Return _ShowAudioFilenameEditor
      End Get
      Set(value As Boolean)
        If Not _ShowAudioFilenameEditor.Equals(value) Then
          _ShowAudioFilenameEditor = value
          NotifyPropertyChanged("ShowAudioFilenameEditor")
        End If
      End Set
    End Property

    Private _Name As String = ""
    ''' <summary>
    ''' Gets or sets the name of the Mix
    ''' </summary>
    Public Property Name() As String Implements IPublishable.Name
      Get
        Return _Name
      End Get
      Set(value As String)
        If _Name Is Nothing OrElse Not _Name.Equals(value) Then
          _Name = value
          NotifyPropertyChanged("Name")
        End If
      End Set
    End Property

    Private _PictureFilename As String = ""
    ''' <summary>
    ''' Gets or sets a picture to represent the Mix. Optional.
    ''' </summary>
    ''' <remarks>Max 10 MB.</remarks>
    Public Property PictureFilename() As String
      Get
        Return _PictureFilename
      End Get
      Set(value As String)
        If _PictureFilename Is Nothing OrElse Not _PictureFilename.Equals(value) Then
          _PictureFilename = value
          NotifyPropertyChanged("PictureFilename")
        End If
      End Set
    End Property

    Private _Description As String = ""
    ''' <summary>
    ''' Gets or sets the description. Optional.
    ''' </summary>
    Public Property Description() As String Implements IPublishable.Description
      Get
        Return _Description
      End Get
      Set(value As String)
        If _Description Is Nothing OrElse Not _Description.Equals(value) Then
          _Description = value
          NotifyPropertyChanged("Description")
        End If
      End Set
    End Property

    Private _Tags As New ObjectModel.ObservableCollection(Of String)
    ''' <summary>
    ''' Gets or sets a collection of tags to help people find your upload. Optional.
    ''' </summary>
    Public Property Tags() As ObjectModel.ObservableCollection(Of String)
      Get
        Return _Tags
      End Get
      Set(value As ObjectModel.ObservableCollection(Of String))
        ' Equals here is reference equality on the collection, so assigning a different collection
        ' holding the same tags still raises the notification.
        If _Tags Is Nothing OrElse Not _Tags.Equals(value) Then
          _Tags = value
          NotifyPropertyChanged("Tags")
        End If
      End Set
    End Property

    Private _PublishDate As DateTime?
    ''' <summary>
    ''' Gets or sets a Date/Time for publishing after the upload has completed.
    ''' </summary>
    Public Property PublishDate() As DateTime? Implements IPublishable.PublishDate
      Get
        Return _PublishDate
      End Get
      Set(value As DateTime?)
        If Not _PublishDate.HasValue OrElse Not _PublishDate.Equals(value) Then
          _PublishDate = value
          NotifyPropertyChanged("PublishDate")
        End If
      End Set
    End Property

    Private _IsProAccount As Boolean
    Public Property IsProAccount() As Boolean Implements IPublishable.IsProAccount
      Get
        Return _IsProAccount
      End Get
      Set(value As Boolean)
        If Not _IsProAccount.Equals(value) Then
          _IsProAccount = value
          ' Non-pro accounts require Immediate publishing time, and cannot disable comments or hide stats
          If Not _IsProAccount Then
            Me.PublishTimeType = PublishTimeEnum.Immediately
            Me.DisableComments = False
            Me.HideStats = False
          End If
          NotifyPropertyChanged("IsProAccount")
        End If
      End Set
    End Property

    Private _DisableComments As Boolean
    Public Property DisableComments() As Boolean
      Get
        Return _DisableComments
      End Get
      Set(value As Boolean)
        If Not _DisableComments.Equals(value) Then
          _DisableComments = value
          NotifyPropertyChanged("DisableComments")
        End If
      End Set
    End Property

    Private _HideStats As Boolean
    Public Property HideStats() As Boolean
      Get
        Return _HideStats
      End Get
      Set(value As Boolean)
        If Not _HideStats.Equals(value) Then
          _HideStats = value
          NotifyPropertyChanged("HideStats")
        End If
      End Set
    End Property

    ''' <summary>
    ''' WithEvents ties _Sections_CollectionChanged to whichever collection is currently in the
    ''' field, so replacing the field moves the handler to the new collection.
    ''' </summary>
    Private WithEvents _Sections As New TrulyObservableCollection(Of MixcloudUploadSection)
    Public Property Sections() As TrulyObservableCollection(Of MixcloudUploadSection)
      Get
        Return _Sections
      End Get
      Set(value As TrulyObservableCollection(Of MixcloudUploadSection))
        Dim bSortNeeded As Boolean
        If _Sections Is Nothing OrElse Not _Sections.Equals(value) Then
          ' A sort happens only when there was no previous collection; a replacement for an
          ' existing collection is taken as given. This also stops the setter call made from
          ' SortSections from sorting again.
          If _Sections Is Nothing Then bSortNeeded = True
          _Sections = value
          If bSortNeeded Then Me.SortSections()
          NotifyPropertyChanged("Sections")
        End If
      End Set
    End Property

    ''' <summary>
    ''' Copies the sections, sorts the copy and installs it as a new collection. As a result, the
    ''' instance behind Sections changes after every sort, and a reference taken earlier no longer
    ''' follows the current list.
    ''' </summary>
    Private Sub SortSections()
      If _Sections IsNot Nothing Then
        Dim list = _Sections.ToList

        ' Orders sections by StartTime. At equal times chapters come before tracks, chapters are
        ' ordered by ChapterName and tracks by TrackTitle. For example, a chapter "Intro" and a
        ' track "Song" both at 00:05:00 sort as Intro, then Song.
        list.Sort(Function(a, b)
                    If a.StartTime < b.StartTime Then
                      Return -1
                    ElseIf a.StartTime > b.StartTime Then
                      Return 1
                    Else
                      If a.IsChapter And b.IsChapter Then
                        Return String.Compare(a.ChapterName, b.ChapterName)
                      ElseIf a.IsChapter Then
                        Return -1
                      ElseIf b.IsChapter Then
                        Return 1
                      Else
                        Return String.Compare(a.TrackTitle, b.TrackTitle)
                      End If
                    End If
                  End Function)

        ' Assigning through the property, not the field, raises PropertyChanged for Sections and
        ' moves the WithEvents handler to the sorted copy.
        Me.Sections = New TrulyObservableCollection(Of MixcloudUploadSection)(list)
      End If
    End Sub
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Throws ArgumentException at the first rule that fails. It must run before
    ''' ConvertAudioFileAsync and ValidateAudioFile, because it is the only place
    ''' AudioFileRequiresConversion is set.
    ''' </summary>
    Public Sub Validate() Implements IPublishable.Validate
      If Me.DoAudioFileVerification Then

        If Not IO.File.Exists(Me.AudioFile) Then
          Throw New ArgumentException("The specified audio file was not found.")
        Else
          Dim fi As New IO.FileInfo(Me.AudioFile)
          ' The extension is upper-cased, so "mix.wav" and "mix.WAV" both match the WAV case.
          Select Case fi.Extension.ToUpper
            Case ".MP3"
              _AudioFileRequiresConversion = False
            Case ".WAV", ".MP2"
              _AudioFileRequiresConversion = True
            Case ".AAC", ".M4A", ".MP4", ".OGG"
              _AudioFileRequiresConversion = False
            Case Else
              Throw New ArgumentException("The specified audio file is in an unsupported format. Supported formats are WAV, MP2, MP3, AAC, M4A, MP4, OGG.")
          End Select
        End If
      End If

      If Not String.IsNullOrWhiteSpace(Me.PictureFilename) Then
        If Not IO.File.Exists(Me.PictureFilename) Then
          Throw New ArgumentException("The specified picture file was not found.")
        Else
          Dim fi As New IO.FileInfo(Me.PictureFilename)
          ' The limit is 10 × 1024 × 1024 = 10,485,760 bytes, and a picture of exactly that size
          ' passes.
          If fi.Length > (10 * 1024 * 1024) Then Throw New ArgumentException("The specified picture file is larger than the maximum supported size of 10MB.")
        End If
      End If

      ' A publish date is demanded only for a pro account with scheduled timing; every other
      ' combination accepts a missing date.
      If Me.IsProAccount AndAlso Me.PublishTimeType = PublishTimeEnum.Scheduled Then
        If Not Me.PublishDate.HasValue Then Throw New ArgumentException("A Publish date must be specified.")
      End If

      ' Check section values
      Dim section = 1
      ' Sections are classified by which text fields are filled, not by IsChapter. A chapter needs
      ' ChapterName with artist and title blank; a track needs both artist and title with
      ' ChapterName blank. The counter makes the error messages 1-based.
      For Each category In Me.Sections
        If String.IsNullOrWhiteSpace(category.ChapterName) AndAlso String.IsNullOrWhiteSpace(category.ArtistName) AndAlso String.IsNullOrWhiteSpace(category.TrackTitle) Then
          Throw New ArgumentException($"Section {section} must have either a Chapter title or an Artist name and Song title.")
        End If
        If Not String.IsNullOrWhiteSpace(category.ChapterName) AndAlso (Not String.IsNullOrWhiteSpace(category.ArtistName) Or Not String.IsNullOrWhiteSpace(category.TrackTitle)) Then
          Throw New ArgumentException($"Section {section} cannot have both Chapter and Track information.")
        End If
        If String.IsNullOrWhiteSpace(category.ChapterName) Then
          If String.IsNullOrWhiteSpace(category.ArtistName) Then
            Throw New ArgumentException($"Section {section} requires an artist name.")
          ElseIf String.IsNullOrWhiteSpace(category.TrackTitle) Then
            Throw New ArgumentException($"Section {section} requires an song title.")
          End If
        End If
        If category.StartTime < TimeSpan.Zero Then
          Throw New ArgumentException($"Start time for Section {section} cannot be less than zero.")
        End If
        section += 1
      Next

    End Sub

    ''' <summary>
    ''' Performs the final audio file validation check to check that each section start time is less than the duration of the final audio file.
    ''' </summary>
    Public Sub ValidateAudioFile(silentMode As Boolean) Implements IPublishable.ValidateAudioFile
      If Me.DoAudioFileVerification Then
        Dim audioFile As New PSqAUDIOFILE2Lib.AudioFile2
        Try
          audioFile.OpenFile(Me.AudioFile, PSqAUDIOFILE2Lib.FormatTypeConstants.DEFAULT, PSqAUDIOFILE2Lib.FlagOpen.READ)

          ' Duration is in milliseconds: it is divided by 1000 here and compared directly with
          ' each section's TotalMilliseconds below.
          Dim durationSeconds = audioFile.Duration / 1000

          ' Check that the file size would be less than 500MB.
          Dim bytesPerSecond As Double = If(Me.AudioFileRequiresConversion, 40000, 16000)
          ' Size is estimated at 40000 bytes per second (320 kbit/s MP3) when the file will be
          ' converted, otherwise at 16000 bytes per second. At 40000 bytes per second the
          ' 524,288,000-byte limit is reached at about 13,107 seconds, about 3.6 hours.
          Dim maxFileSizeBytes As Long = CLng(durationSeconds * bytesPerSecond)
          ' At the 16000 bytes-per-second rate, the same 524,288,000-byte limit allows 32,768
          ' seconds, about 9.1 hours.
          If (maxFileSizeBytes > 500 * 1024 * 1024) Then
            Throw New ArgumentException($"The specified audio file would be larger than the maximum supported file size of 500MB after conversion.")
          End If

          ' Check section start times.
          Dim section = 1
          ' A section must start strictly before the end of the audio. A start exactly equal to
          ' Duration gets one message and a start beyond it gets another.
          For Each category In Me.Sections
            If category.StartTime.TotalMilliseconds = audioFile.Duration Then
              Throw New ArgumentException($"Start time for Section {section} is equal to the duration of the specified audio file.")
            ElseIf category.StartTime.TotalMilliseconds > audioFile.Duration Then
              Throw New ArgumentException($"Start time for Section {section} is after the duration of the specified audio file.")
            End If
            section += 1
          Next

        Catch ex As Exception
          Throw
        Finally
          ' Runs after success and after any thrown check, so the audio file is closed whichever
          ' way the method leaves.
          audioFile.CloseFile()
        End Try
      End If
    End Sub

#End Region

#Region "Convert Audio File"
    ''' <summary>
    ''' Any change to the section list re-sorts it and refreshes HasSections, which has no setter of
    ''' its own to raise that notification.
    ''' </summary>
    Private Sub _Sections_CollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs) Handles _Sections.CollectionChanged
      SortSections()
      NotifyPropertyChanged("HasSections")
    End Sub

    Public ReadOnly Property HasSections() As Boolean
      Get
        Return (Me.Sections.Count > 0)
      End Get
    End Property

#End Region

    Private _ParentElement As FrameworkElement
    Public Property ParentElement() As FrameworkElement Implements IPublishable.ParentElement
      Get
        Return _ParentElement
      End Get
      Set(value As FrameworkElement)
        _ParentElement = value
      End Set
    End Property

    ''' <summary>
    ''' A delete failure on one temporary file is swallowed, so the remaining files are still tried.
    ''' </summary>
    Public Sub Close()

      For Each file In mTempFiles
        Try
          DFSDelete(file)
        Catch ex As Exception
          ' Don't report any errors if we can't delete the temp files
        End Try
      Next

    End Sub

    ''' <summary>
    ''' Returns True or throws; it never returns False. With no conversion needed it hands back the
    ''' original path. Otherwise it converts on a thread-pool thread and records the temporary MP3
    ''' both as AudioFileToUpload and for deletion by Close.
    ''' </summary>
    Friend Async Function ConvertAudioFileAsync(progress As ProgressClass, silentMode As Boolean) As Task(Of Boolean)
      ___BRDebug.EnterMethod2(DebugMode.Normal, "", "ConvertAudioFileAsync", "D:\Developer\Repos\Publishing5\Publishing5\Mixcloud\MixcloudUpload.vb", 355)

      If Not AudioFileRequiresConversion Then
        ' File is already in the correct format, so just use the original file
        _AudioFileToUpload = AudioFile
        ___BRDebug.ExitMethod2(DebugMode.Normal, "No conversion needed", "ConvertAudioFileAsync", "D:\Developer\Repos\Publishing5\Publishing5\Mixcloud\MixcloudUpload.vb", 360)
        Return True
      End If

      ' Otherwise convert it
      Dim destFileName As String = ""
      Try
        ' Because the work runs inside Task.Run, the progress properties, _AudioFileToUpload and
        ' mTempFiles are all updated from a worker thread.
        Await Task.Run(
        Sub()
          If progress IsNot Nothing Then
            progress.CurrentActionCaption = "Converting audio file..."
            progress.CurrentActionProgress = 0
          End If

          Dim caf As New CopyAudioFile
          Dim parameters As New CopyAudioFile.CopyAudioFileParams
          ' A GUID in the name keeps repeated or concurrent conversions from writing to the same
          ' temporary file.
          destFileName = IO.Path.Combine(IO.Path.GetTempPath, "MixcloudTemp-" & Guid.NewGuid.ToString & ".mp3")
          ' The target is MP3 at 44.1 kHz stereo and 320 kbit/s. That is 40000 bytes per second,
          ' the rate ValidateAudioFile uses for its size estimate when conversion is required.
          parameters.DestinationFormat = New AudioFormat(AudioFormat.FormatTypeEnum.MP3, AudioFormat.SamplerateEnum.Fs_44_1, AudioFormat.ChannelsEnum.Stereo, AudioFormat.BitRateEnum.BR_320)

          If progress IsNot Nothing Then
            ' The handler forwards the percentage and never sets cancel, so the conversion cannot
            ' be cancelled through this handler.
            AddHandler caf.AddAudioProgressEvent, Sub(percentComplete As Single, ByRef cancel As Boolean) progress.CurrentActionProgress = percentComplete
          End If

          Dim copyResult = caf.CopyAudioFile(Me.AudioFile, destFileName, parameters, silentMode)
          ' Any result other than Success throws with the numeric code and its name, and the outer
          ' Catch then wraps that exception.
          If copyResult <> CopyAudioFile.CopyResultEnum.Success Then
            Throw New ArgumentException($"The audio conversion failed with code: {CInt(copyResult)} ({copyResult.ToString})")
          End If

          ' These are set only after a successful copy, so a failed conversion leaves
          ' AudioFileToUpload unchanged and adds nothing for Close to delete.
          _AudioFileToUpload = destFileName
          mTempFiles.Add(destFileName)

        End Sub)

        ___BRDebug.ExitMethod2(DebugMode.Normal, "No conversion needed", "ConvertAudioFileAsync", "D:\Developer\Repos\Publishing5\Publishing5\Mixcloud\MixcloudUpload.vb", 404)
        Return True

      Catch ex As Exception
        ' destFileName is still empty if the failure came before the temporary path was chosen.
        ' The error is reported and then thrown again, wrapped with both file names and keeping
        ' the original as InnerException.
        ___BRDebug.ReportError($"converting the audio file '{Me.AudioFile}' to '{destFileName}'", ex, True)
        ___BRDebug.ExitMethod2(DebugMode.Normal, "failed", "ConvertAudioFileAsync", "D:\Developer\Repos\Publishing5\Publishing5\Mixcloud\MixcloudUpload.vb", 410)
        Throw New Exception($"converting the audio file '{Me.AudioFile}' to '{destFileName}'", ex)
      End Try
    End Function

  End Class


  ''' <summary>
  ''' One chapter marker or track entry in the mix, positioned by the time of day held in StartDate.
  ''' </summary>
  Public Class MixcloudUploadSection
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
      RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' New sections default to chapters.
    ''' </summary>
    Private _IsChapter As Boolean = True
    Public Property IsChapter() As Boolean
      Get
        Return _IsChapter
      End Get
      Set(value As Boolean)
        If Not _IsChapter.Equals(value) Then
          _IsChapter = value
          NotifyPropertyChanged("IsChapter")
        End If
      End Set
    End Property

    Private _ChapterName As String = ""
    Public Property ChapterName() As String
      Get
        Return _ChapterName
      End Get
      Set(value As String)
        If _ChapterName Is Nothing OrElse Not _ChapterName.Equals(value) Then
          _ChapterName = value
          NotifyPropertyChanged("ChapterName")
        End If
      End Set
    End Property

    Private _ArtistName As String = ""
    Public Property ArtistName() As String
      Get
        Return _ArtistName
      End Get
      Set(value As String)
        If _ArtistName Is Nothing OrElse Not _ArtistName.Equals(value) Then
          _ArtistName = value
          NotifyPropertyChanged("ArtistName")
        End If
      End Set
    End Property

    Private _TrackTitle As String = ""
    Public Property TrackTitle() As String
      Get
        Return _TrackTitle
      End Get
      Set(value As String)
        If _TrackTitle Is Nothing OrElse Not _TrackTitle.Equals(value) Then
          _TrackTitle = value
          NotifyPropertyChanged("TrackTitle")
        End If
      End Set
    End Property

    Private _StartDate As DateTime
    Public Property StartDate() As DateTime
      Get
        Return _StartDate
      End Get
      Set(value As DateTime)
        If Not _StartDate.Equals(value) Then
          _StartDate = value
          ' StartTime is derived from StartDate, so both names are raised for anything bound to
          ' either.
          NotifyPropertyChanged("StartDate")
          NotifyPropertyChanged("StartTime")
        End If
      End Set
    End Property

    Public ReadOnly Property StartTime() As TimeSpan
      Get
        ' Only hour, minute and second are kept, and the date and milliseconds are dropped. For
        ' example, 01:02:03.750 on any day gives 01:02:03.
        Return New TimeSpan(_StartDate.Hour, StartDate.Minute, _StartDate.Second)
      End Get
    End Property
    ''' <summary>
    ''' Checks fields according to IsChapter, unlike MixcloudUpload.Validate, which decides by which
    ''' text fields are filled.
    ''' </summary>
    Public Sub Validate()
      If Me.IsChapter Then
        If String.IsNullOrWhiteSpace(Me.ChapterName) Then Throw New ArgumentException("A Chapter Name must be specified if this section is a Chapter.")
      Else
        If String.IsNullOrWhiteSpace(Me.ArtistName) Then Throw New ArgumentException("An Artist Name must be specified if this section is a Track.")
        If String.IsNullOrWhiteSpace(Me.TrackTitle) Then Throw New ArgumentException("A Track Title must be specified if this section is a Track.")
      End If
      If Me.StartTime < TimeSpan.Zero Then Throw New ArgumentException("The Start Time cannot be before 00:00:00.")
    End Sub
  End Class
End Namespace
