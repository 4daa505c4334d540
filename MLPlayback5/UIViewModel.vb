' Holds the state of a playback window's view model: events for the view, zoom limits, the loaded
' day, log and selection data, feature flags and the Prism commands the view binds to. The Listen
' Again check reads a per-user registry flag first. If that flag does not disable the feature, it
' then requires the helper executable to exist beside the running assembly. It publishes the
' outcome through ListenAgainVisibility, whose setter raises change notification only when the
' value actually differs.
Imports System.Collections.ObjectModel
Imports System.Data
Imports System.IO
Imports System.Windows
Imports GaldeLio.Common5
Imports GaldeLio.MLCore5
Imports GaldeLio.ViewModel
Imports GaldeLio.Xaml
Imports Prism.Commands

Partial Public Class UIViewModel
    Inherits ViewModelBase

#Region "Events"

    Public Event ViewportChanged As ViewportChangedEventHandler
    Public Event StatusChange As StatusChangeEventHandler
    Public Event LevelChanged As LevelChangedEventHandler
    Public Event OnExportSelection As OnExportSelectionEventHandler
    Public Event SelectionChanged As SelectionChangedEventHandler

#End Region 'Events

#Region "Constants"

    ''' <summary>
    ''' Declared as a field rather than a constant because an array cannot be a Const, so it must be
    ''' assigned at run time before any zoom step reads it.
    ''' </summary>
    Private ZoomLevels As Single()
    Private Const MaxMruItems As Integer = 8
    Public Const NO_LOG_TEXT As String = "(No Log open)"
    ''' <summary>
    ''' MIN_ZOOM_INDEX and MAX_ZOOM_INDEX together allow seven zoom positions, 0 through 6.
    ''' </summary>
    Private Const MIN_ZOOM_INDEX As Integer = 0
    Private Const MAX_ZOOM_INDEX As Integer = 6
    Public Const CUE_TIME_MS As Integer = 300000 '5 minutes

#End Region 'Constants

#Region "Fields"

    Private _Zoom As Single
    Private _ZoomIndex As Integer
    Private _CanZoomIn As Boolean
    Private _CanZoomOut As Boolean
    Private _CanMoveToPrevDay As Boolean
    Private _CanMoveToNextDay As Boolean
    Private _CanSearch As Boolean
    Private _CanClearSearch As Boolean
    Private _CanAddEventToCompilation As Boolean
    Private _CanExportSelection As Boolean
    Private _CanAddSelectionToCompilation As Boolean
    Private _HasSelection As Boolean
    Private _MLastDayLoaded As Date
    Private _IsLogOpen As Boolean
    Private _LastError As String

    Private mCursorPos As Date
    Private mCurrentDay As Date
    Private mAvailableLogs As ObservableCollection(Of LogConnectionInfo)
    Private mCurrentLog As LogConnectionInfo
    Private mbLoadingDay As Boolean
    Private mEventsDT As DataTable
    Private mEpgDT As DataTable
    Private mHardwareSubsDT As DataTable

    Private _ViewportStart As TimeSpan
    Private _ViewportEnd As TimeSpan
    Private _PlayState As PlayStateEnum
    Private _IsExportingSelection As Boolean
    Private _ExportSelectionText As String
    Private _LockObj As Object
    Private _IsMuted As Boolean
    Private _SnapEnabled As Boolean
    Private _ShowMetadataPanel As Boolean
    Private _ShowCompilationPanel As Boolean

    Private mbPlayingSelection As Boolean

    Private _IsDayLoaded As Boolean
    ''' <summary>
    ''' WithEvents lets handlers in this class attach to the player's events with Handles clauses,
    ''' and they are rewired automatically whenever a new player instance is assigned.
    ''' </summary>
    Private WithEvents mPlayer As NAudioPlayer
    Private _Segments As List(Of PlaybackSegment)
    Private _FirstLogTime As Date
    Private _LastLogTime As Date

    ''' <summary>
    ''' WithEvents also applies to the MRU list and the selection below, so their events can be
    ''' handled declaratively; assigning Nothing detaches those handlers.
    ''' </summary>
    Private WithEvents mruLogs As ObservableCollection(Of MruLog)
    Private WithEvents _Selection As PlaybackSelection

    Private _LicenseStateText As String
    Private _CanChangeLoggingServer As Boolean
    Private _ForceCatalogueFile As String
    Private _LicenseStateTextVisibility As Visibility
    Private _UsePreviewAudioPlayback As Boolean
    Private _UsePreviewAudioExport As Boolean
    Private mDABEnabled As Boolean
    Private mTwitterEnabled As Boolean
    Private mNowPlayingEnabled As Boolean
    Private mSilenceEnabled As Boolean
    Private mEpgEnabled As Boolean
    Private mStreamMetadataEnabled As Boolean
    Private mCompilationHasItems As Boolean
    Private mPlayStartTime As Date
    Private mLastLicenseCheck As Date

#End Region 'Fields

#Region "Properties"

    ''' <summary>
    ''' The simple properties in this region raise no change notification, so a binding that reads
    ''' them will not refresh when they are set.
    ''' </summary>
    Public Property FixCursorTime() As Boolean
        Get
            Return _FixCursorTime
        End Get
        Set(ByVal value As Boolean)
            _FixCursorTime = value
        End Set
    End Property
    Private _FixCursorTime As Boolean

    Public Property ConnectionString() As String
        Get
            Return _ConnectionString
        End Get
        Set(ByVal value As String)
            _ConnectionString = value
        End Set
    End Property
    Private _ConnectionString As String

    Public Property SynchronisationContext() As Windows.Forms.WindowsFormsSynchronizationContext
        Get
            Return _SynchronisationContext
        End Get
        Set(ByVal value As Windows.Forms.WindowsFormsSynchronizationContext)
            _SynchronisationContext = value
        End Set
    End Property
    Private _SynchronisationContext As Windows.Forms.WindowsFormsSynchronizationContext

#End Region 'Properties

#Region "Commands"
    ''' <summary>
    ''' These are Prism DelegateCommands; a command's enabled state in the view updates only when
    ''' RaiseCanExecuteChanged is called on it.
    ''' </summary>
    Public Property NudgeLeftCommand As DelegateCommand
    Public Property NudgeRightCommand As DelegateCommand
    Public Property ZoomInCommand As DelegateCommand
    Public Property ZoomOutCommand As DelegateCommand
    Public Property ZoomMinimumCommand As DelegateCommand
    Public Property ZoomMaximumCommand As DelegateCommand
    Public Property CentreViewOnCursorCommand As DelegateCommand
    Public Property CentreViewOnSelectionCommand As DelegateCommand
    Public Property LoadLogCommand As DelegateCommand(Of LogConnectionInfo)
    Public Property ClearSelectionCommand As DelegateCommand
    Public Property ExportSelectionCommand As DelegateCommand
    Public Property AddSelectionToCompilationCommand As DelegateCommand
    Public Property LogPropertiesCommand As DelegateCommand
    Public Property OpenLogPropertiesLocationCommand As DelegateCommand
    Public Property GoToPreviousDayCommand As DelegateCommand
    Public Property GoToNextDayCommand As DelegateCommand
    Public Property PlaySelectionCommand As DelegateCommand
    Public Property PlaySelectionEndCommand As DelegateCommand
    Public Property HomeCommand As DelegateCommand
    Public Property PlayPauseCommand As DelegateCommand
    Public Property SnapCommand As DelegateCommand
    Public Property RefreshCommand As DelegateCommand
    Public Property ShowMetadataCommand As DelegateCommand
    Public Property ShowCompilationCommand As DelegateCommand
    Public Property ListenAgainCommand As DelegateCommand
#End Region

#Region "Methods"

    ''' <summary>
    ''' Clear on an ObservableCollection raises a Reset CollectionChanged notification, so any bound
    ''' MRU menu empties at once.
    ''' </summary>
    Public Sub ClearMruList()
        mruLogs.Clear()
    End Sub
    ''' <summary>
    ''' Decides whether Listen Again is offered and pushes the result to both the command's enabled
    ''' state and the menu item's visibility.
    ''' </summary>
    Private Sub GetCanLaunchListenAgain()
        Dim ListenAgainDisabled As Boolean
        ___BRDebug.EnterMethod2()

        ListenAgainDisabled = False

        Try
            ' The key is opened read-only under HKEY_CURRENT_USER; if it does not exist,
            ' OpenSubKey returns Nothing and the Using block still works.
            Using rkCurrentUser As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey("SOFTWARE\GaldeLio\Myriad Logging v5")
                ' The null-conditional yields Nothing when the key is absent, and
                ' Convert.ToBoolean(Nothing) returns False, so a missing key or value leaves the
                ' feature enabled.
                ListenAgainDisabled = Convert.ToBoolean(rkCurrentUser?.GetValue("DisableListenAgain", False))
            End Using
            ' The file check runs only when the registry has not already disabled the feature. For
            ' example, an install without the ListenAgain folder ends up with the flag True.
            If Not ListenAgainDisabled Then
                'Add a check for the existence of the exe.  Note that this covers all situations, including listen again being disabled 
                '(e.g. Community Version)
                ListenAgainDisabled = Not CheckFileExists(Path.Combine(My.Computer.FileSystem.GetParentPath(Reflection.Assembly.GetExecutingAssembly.Location), "ListenAgain", "MLListenAgain5.exe"))
            End If
        Catch ex As Exception
            ' If an exception is thrown, the flag keeps whatever value it had at that point. An
            ' exception during the registry read therefore leaves it False, and the item is shown.
            AppendException(___BRDebug.DebugMode, ex)
        End Try
        Append($"ListenAgain menu item is disabled: {ListenAgainDisabled}")
        ' Makes the view re-query the command's CanExecute so that the menu item's enabled state
        ' matches the new decision.
        ListenAgainCommand.RaiseCanExecuteChanged()
        ListenAgainVisibility = If(ListenAgainDisabled, Visibility.Collapsed, Visibility.Visible)
        ___BRDebug.ExitMethod2()
    End Sub

#End Region 'Methods

#Region "Properties"
    Public Property ListenAgainVisibility() As Visibility
        Get
            Return _ListenAgainVisibility
        End Get
        Set(ByVal value As Visibility)
            ' Comparing before assigning avoids raising PropertyChanged, and re-rendering
            ' bindings, when the visibility is set to the value it already has.
            If value <> _ListenAgainVisibility Then
                _ListenAgainVisibility = value
                OnPropertyChanged("ListenAgainVisibility")
            End If
        End Set
    End Property
    Private _ListenAgainVisibility As Visibility
#End Region
End Class
