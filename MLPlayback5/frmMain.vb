' Declares the designer-managed part of the main Windows Forms window: the child controls it owns,
' fixed constants, and the private state fields that the form's other methods share. The controls
' are declared WithEvents, so handlers attach through Handles clauses, and reassigning one of
' these fields moves those handlers to the newly assigned object. Two ElementHost fields place WPF
' elements inside the WinForms layout. Implementing IMessageFilter commits the class to a
' PreFilterMessage method, which Windows Forms calls for UI-thread messages once the form is
' registered with Application.AddMessageFilter.
Imports System.Data.SqlClient
Imports System.Diagnostics.CodeAnalysis
Imports System.Timers
Imports System.Windows.Threading
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Common
Imports GaldeLio.Common5.Metrics
Imports Prism.Regions

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form
    Implements System.Windows.Forms.IMessageFilter

    ''' <summary>
    ''' These control fields are Friend, so any code in the same assembly can reach them directly,
    ''' not just this form.
    ''' </summary>
    Friend WithEvents cmdMovePrevDay As System.Windows.Forms.Button
    Friend WithEvents cmdMoveNextDay As System.Windows.Forms.Button
    Friend WithEvents ctlHourBar As UViewTrackBar
    Friend WithEvents ctlTimeView As TimeView
    Friend WithEvents tipMain As System.Windows.Forms.ToolTip
    Friend WithEvents pnlSearchEvents As System.Windows.Forms.Panel
    Friend WithEvents pnlSearchEventsInner As System.Windows.Forms.Panel
    Friend WithEvents txtEventSearch As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cmdClearSearch As System.Windows.Forms.Button
    Friend WithEvents cmdSearch As System.Windows.Forms.Button
    Friend WithEvents cmdAddtoCompilation As System.Windows.Forms.Button
    Friend WithEvents lvwEvents As System.Windows.Forms.ListView
    Friend WithEvents cboEventType As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents lblDateRangeFrom As System.Windows.Forms.Label
    Friend WithEvents lblDateRangeTo As System.Windows.Forms.Label
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader3 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader4 As System.Windows.Forms.ColumnHeader
    Friend WithEvents dtEventStartTime As System.Windows.Forms.DateTimePicker
    Friend WithEvents dtEventEndTime As System.Windows.Forms.DateTimePicker
    Friend WithEvents PlaybackViewBindingSource As System.Windows.Forms.BindingSource
    Friend WithEvents cboDateRange As System.Windows.Forms.ComboBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents cboEventSubType As System.Windows.Forms.ComboBox
    Friend WithEvents lblEventSubType As System.Windows.Forms.Label
    Friend WithEvents imgSearchResults As System.Windows.Forms.ImageList
    Friend WithEvents lblSearching As System.Windows.Forms.Label
    Friend WithEvents lvwMetadataViewport As System.Windows.Forms.ListView
    Friend WithEvents cmdCompile As System.Windows.Forms.Button
    Friend WithEvents lvwCompilation As System.Windows.Forms.ListView
    Friend WithEvents pnlSearchControlActive As System.Windows.Forms.Panel
    Friend WithEvents ColumnHeader6 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ctlPeakRight As UPeakBar
    Friend WithEvents ctlPeakLeft As UPeakBar
    Friend WithEvents cmdCompileRecurrence As System.Windows.Forms.Button
    Friend WithEvents imgVUMeter As System.Windows.Forms.ImageList
    Friend WithEvents imgPlayControls As System.Windows.Forms.ImageList
    ''' <summary>
    ''' ElementHost is the Windows Forms control that hosts a WPF element, so whatever it carries is
    ''' laid out and sized by the WinForms parent.
    ''' </summary>
    Friend WithEvents ctlRibbonHost As System.Windows.Forms.Integration.ElementHost
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents ElementHost1 As System.Windows.Forms.Integration.ElementHost
    Friend WithEvents cmdMute As System.Windows.Forms.Button
    Friend WithEvents imgMute As System.Windows.Forms.ImageList
    Friend WithEvents cboSearchEpgProgramme As System.Windows.Forms.ComboBox
    Friend WithEvents lblSearchEPGProgramme As System.Windows.Forms.Label
    Friend WithEvents tabPageQuickExport As System.Windows.Forms.TabPage
    Friend WithEvents pnlQuickExport As System.Windows.Forms.Panel
    Friend WithEvents cmdOpenExportDirectory As System.Windows.Forms.Button
    Friend WithEvents cmdCancelAllQuickExports As System.Windows.Forms.Button
    Friend WithEvents cmdRemoveAllCompletedQuickExports As System.Windows.Forms.Button

#Region "Class level declarations"
    ''' <summary>
    ''' Const values are fixed at compile time and copied into every place that uses them, so a
    ''' change here takes effect only after this assembly is rebuilt.
    ''' </summary>
    Const EPG_IMG_INDEX_ITEM As Integer = 6
    Const EPG_IMG_INDEX_FOLDER_CLOSED As Integer = 9
    Const EPG_IMG_INDEX_FOLDER_OPEN As Integer = 10
    Const DRAG_THRESHOLD As Integer = 4

    ''' <summary>
    ''' Taken with the EPG_IMG_INDEX group above, the index constants cover 0 to 5 here, 6, then 7
    ''' and 8 here, then 9 and 10, so no two of them share a value.
    ''' </summary>
    Const ImgMetadataHardwareOn As Integer = 0
    Const ImgMetadataSilenceOn As Integer = 1
    Const ImgMetadataTextOn As Integer = 2
    Const ImgMetadataTwitterOn As Integer = 3
    Const ImgMetadataDABOn As Integer = 4
    Const ImgMetadataNowPlayingOn As Integer = 5
    Const ImgSortAscending As Integer = 7
    Const ImgSortDescending As Integer = 8

    Const TAG_CODE As Integer = 1
    Const TAG_NONE As Integer = 0

    Const SPLITTER_TOP_LIMIT As Integer = 447
    Const SPLITTER_LEFT_LIMIT As Integer = 250
    Const SPLITTER_RIGHT_LIMIT As Integer = 340

    ''' <summary>
    ''' This is the only Long constant here, so arithmetic or comparisons against it widen Integer
    ''' operands to Long.
    ''' </summary>
    Const MOUSEWHEELFREQUENCY As Long = 250000
    Const METADATA_FILTER_HEIGHT As Integer = 130

#Disable Warning IDE0044 ' Add readonly modifier

    ''' <summary>
    ''' The Disable and Enable Warning pair around these fields silences the IDE0044 suggestion to
    ''' mark them ReadOnly; only the editor hint changes, not compiled behavior.
    ''' </summary>
    Dim mbEventsPaneVisible As Boolean
    Dim mbEPGPaneVisible As Boolean
    Dim mLastSourceType As LastSourceTypeEnum
    Dim mLastSourceValue As String
    Dim mNudgeStartTime As DateTime
    Dim mNudgeDirection As Integer

    Private mbSearchStopped As Boolean

    Private mbRibbonExpanded As Boolean
    ''' <summary>
    ''' Starts as Nothing, so a List must be assigned before any Add or For Each, or a
    ''' NullReferenceException is thrown.
    ''' </summary>
    Private mPrePostRollTimes As List(Of PrePostRollTime)

    'EPG control changes
    Private WithEvents mView As UIViewModel
    ''' <summary>
    ''' Because the field is WithEvents, setting it to Nothing stops any Handles mRibbon methods
    ''' from firing, and assigning another object wires them to that object instead.
    ''' </summary>
    Private WithEvents mRibbon As WpfRibbon

    ''' <summary>
    ''' Booleans default to False, so both drag flags start cleared until other code sets them.
    ''' </summary>
    Private mbMetadataStartDrag As Boolean
    Private mbSearchStartDrag As Boolean
    Private mMetadataItemLeft As Integer

    Private mCurrentHWTOP As Integer

    Private mRibbonMinimised As Boolean

    Private mMouseWheelDelta As Integer
    Private mMouseWheelLParam As IntPtr     'stores the mouse pointer reference when the mouse wheel was used
    Private mbLoaded As Boolean          'set after the form has been loaded

    ''' <summary>
    ''' Both offsets default to 0 until assigned.
    ''' </summary>
    Private mHSplitterRHSOffset As Integer
    Private mVSplitterBottomOffset As Integer

#Enable Warning IDE0044 ' Add readonly modifier

    'EPG
#Disable Warning IDE0044 ' Add readonly modifier
    ''' <summary>
    ''' Being an Integer field, this reads 0 before any value has been stored.
    ''' </summary>
    Private mLastSearchEventType As Integer


#Enable Warning IDE0044 ' Add readonly modifier

    ''' <summary>
    ''' Holds a TabPage reference that is Nothing until assigned.
    ''' </summary>
    Private _CompilationTab As System.Windows.Forms.TabPage

#End Region

End Class
