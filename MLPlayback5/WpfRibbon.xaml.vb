' A WPF ribbon's code-behind that turns button clicks, mouse presses, date-picker changes and
' ribbon size or visibility changes into one ButtonClicked event, whose RibbonEventEnum value the
' host switches on. A few actions act directly on the UIViewModel held in View: marking selection
' start and end from the cursor position, toggling the preview-audio flags, and loading a recent
' log through LoadLogCommand. View must be assigned before those handlers run, because they read
' the backing field directly. Assigning View raises PropertyChanged so that XAML bindings re-read
' it.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Data.SqlClient
Imports GaldeLio.MLCore5
Imports System.Runtime.InteropServices
Imports DevComponents.WpfRibbon
Imports System.Threading
Imports Prism.Commands

Public Class WpfRibbon
  Implements INotifyPropertyChanged

  Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

  ''' <summary>
  ''' Single event for most ribbon actions, told apart by ButtonId. The sender is normally Me, but
  ''' SeeAllLogsButton_Click passes the clicked button instead.
  ''' </summary>
  Public Event ButtonClicked(ByVal sender As Object, ByVal e As WpfRibbonButtonClickEventArgs)
  ''' <summary>
  ''' Raised with the drop-down's own sender and EventArgs.Empty, so it carries no payload about
  ''' which entry was used.
  ''' </summary>
  Public Event MruButtonClicked(sender As Object, e As EventArgs)

  Public Class WpfRibbonButtonClickEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Set once by the constructor and read by ButtonClicked handlers to pick the action.
    ''' </summary>
    Public ButtonId As RibbonEventEnum

    Public Sub New(ByVal buttonType As RibbonEventEnum)
      MyBase.New()
      ButtonId = buttonType
    End Sub


  End Class

  ''' <summary>
  ''' Nudge actions come as Started/Stopped pairs from mouse-down and mouse-up, so a handler can
  ''' tell when a press begins and ends.
  ''' </summary>
  Public Enum RibbonEventEnum
    CentreViewOnSelection
    ZoomIn
    ZoomMaximum
    ZoomOut
    ZoomMinimum
    NudgeLeft
    NudgeRight
    NudgeLeftStarted
    NudgeLeftStopped
    NudgeRightStarted
    NudgeRightStopped
    ToggleSearchPanel
    DateChanged
    ConnectToServer
    Options
    About
    ExitApplication
    ShowLogProperties
    SelectLogMouseDown
    AddSelectionToCompilation
    Home
    RibbonCollapsed
    RibbonExpanded
    SizeChanged
    PlayPause
    MoreLogs
    ToggleEpgPanel
  End Enum


  ''' <summary>
  ''' Prism command bound to the recent-log items; the MruLog passed as the command parameter goes
  ''' straight to LoadMruLogFromRecentTab.
  ''' </summary>
  Public Property LoadLogCommand As New DelegateCommand(Of MruLog)(AddressOf LoadMruLogFromRecentTab)


  Public Sub New()

    ' This call is required by the designer.
    InitializeComponent()

    ' Add any initialization after the InitializeComponent() call.

  End Sub

  ''' <summary>
  ''' Index 0 selects Home, 1 selects View and 2 selects Selection; any other value leaves the
  ''' selection unchanged. The ByRef argument is never written.
  ''' </summary>
  Public Sub SelectTab(ByRef index As Integer)
    Select Case index
      Case 0
        HomeTab.IsSelected = True
      Case 1
        ViewTab.IsSelected = True
      Case 2
        SelectionTab.IsSelected = True
    End Select
  End Sub


  ''' <summary>
  ''' Backing field read directly by the selection, audio and recent-log handlers.
  ''' </summary>
  Dim mView As UIViewModel
  Public Property View As UIViewModel
    Get
      Return mView
    End Get
    Set(value As UIViewModel)
      mView = value
      ' The XAML binds through ElementName to View.MruLogs, View.CurrentDay, View.Selection and
      ' the view's commands and flags.
      ' Raising this makes those bindings re-read after View is replaced.
      RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("View"))

    End Set
  End Property

  ''' <summary>
  ''' Finds a Child of a given item in the visual tree. 
  ''' </summary>
  ''' <param name="parent">A direct parent of the queried item.</param>
  ''' <typeparam name="T">The type of the queried item.</typeparam>
  ''' <param name="childName">x:Name or Name of child. </param>
  ''' <returns>The first parent item that matches the submitted type parameter. 
  ''' If not matched, null will be returned.</returns>
  Private Function FindChild(Of T As DependencyObject)(ByVal parent As DependencyObject, ByVal childName As String) As T
    ' Confirm parent is valid. 
    ' Confirm parent is valid. 
    If parent Is Nothing Then Return Nothing

    ' Stays Nothing if no descendant matches, which is what the function then returns.
    Dim foundChild As T = Nothing

    ' Depth-first search: a non-matching child is searched in full before its next sibling is
    ' looked at.
    Dim childrenCount As Integer = VisualTreeHelper.GetChildrenCount(parent)
    For i As Integer = 0 To childrenCount - 1
      Dim child As DependencyObject = VisualTreeHelper.GetChild(parent, i)
      ' If the child is not of the request child type child

      Dim childType = child.[GetType]()
      ' The type test is exact, so a control whose class derives from T does not match and is only
      ' descended into.
      If childType Is Nothing OrElse childType <> GetType(T) Then
        ' recursively drill down the tree
        foundChild = FindChild(Of T)(child, childName)

        ' If the child is found, break so we do not overwrite the found child. 
        If foundChild IsNot Nothing Then
          Exit For
        End If
      ElseIf Not String.IsNullOrEmpty(childName) Then
        ' A child of type T whose name differs is neither returned nor searched beneath; the loop
        ' moves to its next sibling.
        Dim frameworkElement As System.Windows.FrameworkElement = TryCast(child, System.Windows.FrameworkElement)
        ' If the child's name is set for search
        If Not frameworkElement Is Nothing AndAlso frameworkElement.Name = childName Then
          ' if the child's name is of the request name
          foundChild = DirectCast(child, T)
          Exit For
        End If
      Else
        ' child element found.
        foundChild = DirectCast(child, T)
        Exit For
      End If
    Next

    Return foundChild
  End Function

  Private Sub DtCurrentDate_Loaded(sender As Object, e As RoutedEventArgs) Handles DtCurrentDate.Loaded
    ' The template part is looked up after Loaded, when the template has been applied. If the part
    ' is absent or not a FrameworkElement, TryCast gives Nothing and the layout is left alone.
    Dim textBox = TryCast(DtCurrentDate.Template.FindName("PART_Button", DtCurrentDate), FrameworkElement)
    If textBox IsNot Nothing Then
      textBox.VerticalAlignment = VerticalAlignment.Center
    End If
  End Sub

  Private Sub CmdMarkStartSelect_Click(sender As Object, e As RoutedEventArgs) Handles CmdMarkStartSelect.Click
    ' Stores the cursor's offset from CurrentDay: if CurrentDay is 00:00 and the cursor is at
    ' 14:30 that day, StartTimeSpan becomes 14:30:00. A cursor before CurrentDay gives a negative
    ' span.
    mView.Selection.StartTimeSpan = mView.CursorPosition.Subtract(mView.CurrentDay)
  End Sub

  Private Sub CmdMarkEndSelect_Click(sender As Object, e As RoutedEventArgs) Handles CmdMarkEndSelect.Click
    ' Same offset rule as the start mark; nothing here checks that the end falls after the start.
    mView.Selection.EndTimeSpan = mView.CursorPosition.Subtract(mView.CurrentDay)
  End Sub

  ''' <summary>
  ''' A checked Full Audio button means the full audio rather than the preview; the button is
  ''' disabled while the preview audio permission (from the registry) locks the choice.
  ''' </summary>
  Private Sub FullAudioPlaybackButton_Click(sender As Object, e As RoutedEventArgs) Handles FullAudioPlaybackButton.Click
    ' Flips the view-model flag on each click instead of reading the button's IsChecked state.
    mView.UsePreviewAudioPlayback = Not mView.UsePreviewAudioPlayback
  End Sub

  Private Sub FullAudioExportButton_Click(sender As Object, e As RoutedEventArgs) Handles FullAudioExportButton.Click
    ' Export counterpart of the playback toggle, using the same flip-on-click rule.
    mView.UsePreviewAudioExport = Not mView.UsePreviewAudioExport
  End Sub

  ''' <summary>
  ''' Sends a ribbon event to the UI model awaiting the change.
  ''' </summary>
  ''' <param name="sender"></param>
  ''' <param name="e"></param>
  Private Sub DtCurrentDate_SelectedDateChanged(sender As Object, e As SelectionChangedEventArgs) Handles DtCurrentDate.SelectedDateChanged
    ' The arguments carry no date, so a handler must read the new value from the picker or the
    ' view model.
    RaiseEvent ButtonClicked(Me, New WpfRibbonButtonClickEventArgs(RibbonEventEnum.DateChanged))
  End Sub

  Private Sub CmdZoomIn_Click(sender As Object, e As RoutedEventArgs) Handles CmdZoomIn.Click
    RaiseEvent ButtonClicked(Me, New WpfRibbonButtonClickEventArgs(RibbonEventEnum.ZoomIn))
  End Sub

  Private Sub CmdZoomOut_Click(sender As Object, e As RoutedEventArgs) Handles CmdZoomOut.Click
    RaiseEvent ButtonClicked(Me, New WpfRibbonButtonClickEventArgs(RibbonEventEnum.ZoomOut))
  End Sub

  Private Sub CmdShowSearchPane_Click(sender As Object, e As RoutedEventArgs) Handles CmdShowSearchPane.Click
    RaiseEvent ButtonClicked(Me, New WpfRibbonButtonClickEventArgs(RibbonEventEnum.ToggleSearchPanel))
  End Sub

  Private Sub CmdShowEPGPane_Click(sender As Object, e As RoutedEventArgs) Handles CmdShowEPGPane.Click
    RaiseEvent ButtonClicked(Me, New WpfRibbonButtonClickEventArgs(RibbonEventEnum.ToggleEpgPanel))
  End Sub

  Private Sub ExitButton_Click(sender As Object, e As RoutedEventArgs) Handles ExitButton.Click
    RaiseEvent ButtonClicked(Me, New WpfRibbonButtonClickEventArgs(RibbonEventEnum.ExitApplication))
  End Sub

  Private Sub AboutButton_Click(sender As Object, e As RoutedEventArgs) Handles AboutButton.Click
    RaiseEvent ButtonClicked(Me, New WpfRibbonButtonClickEventArgs(RibbonEventEnum.About))
  End Sub

  Private Sub OptionsButton_Click(sender As Object, e As RoutedEventArgs) Handles OptionsButton.Click
    RaiseEvent ButtonClicked(Me, New WpfRibbonButtonClickEventArgs(RibbonEventEnum.Options))
  End Sub

  Private Sub ConnectToDatabaseOrCatalogueButton_Click(sender As Object, e As RoutedEventArgs) Handles ConnectToDatabaseOrCatalogueButton.Click
    RaiseEvent ButtonClicked(Me, New WpfRibbonButtonClickEventArgs(RibbonEventEnum.ConnectToServer))
  End Sub

  ''' <summary>
  ''' Preview (tunnelling) events fire before the button does its own mouse handling, so both the
  ''' press and the release reach this code.
  ''' </summary>
  Private Sub CmdNudgeLeft_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles CmdNudgeLeft.PreviewMouseLeftButtonDown
    RaiseEvent ButtonClicked(Me, New WpfRibbonButtonClickEventArgs(RibbonEventEnum.NudgeLeftStarted))
  End Sub
  Private Sub CmdNudgeLeft_PreviewMouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles CmdNudgeLeft.PreviewMouseLeftButtonUp
    RaiseEvent ButtonClicked(Me, New WpfRibbonButtonClickEventArgs(RibbonEventEnum.NudgeLeftStopped))
  End Sub

  Private Sub CmdNudgeRight_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles CmdNudgeRight.PreviewMouseLeftButtonDown
    RaiseEvent ButtonClicked(Me, New WpfRibbonButtonClickEventArgs(RibbonEventEnum.NudgeRightStarted))
  End Sub
  Private Sub CmdNudgeRight_PreviewMouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles CmdNudgeRight.PreviewMouseLeftButtonUp
    RaiseEvent ButtonClicked(Me, New WpfRibbonButtonClickEventArgs(RibbonEventEnum.NudgeRightStopped))
  End Sub

  ''' <summary>
  ''' The Home-tab nudge buttons raise the same events as the View-tab ones, so a handler cannot
  ''' tell which tab was used.
  ''' </summary>
  Private Sub CmdNudgeLeftHome_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles CmdNudgeLeftHome.PreviewMouseLeftButtonDown
    RaiseEvent ButtonClicked(Me, New WpfRibbonButtonClickEventArgs(RibbonEventEnum.NudgeLeftStarted))

  End Sub

  Private Sub CmdNudgeLeftHome_PreviewMouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles CmdNudgeLeftHome.PreviewMouseLeftButtonUp
    RaiseEvent ButtonClicked(Me, New WpfRibbonButtonClickEventArgs(RibbonEventEnum.NudgeLeftStopped))
  End Sub

  Private Sub CmdNudgeRightHome_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles CmdNudgeRightHome.PreviewMouseLeftButtonDown
    RaiseEvent ButtonClicked(Me, New WpfRibbonButtonClickEventArgs(RibbonEventEnum.NudgeRightStarted))
  End Sub
  Private Sub CmdNudgeRightHome_PreviewMouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles CmdNudgeRightHome.PreviewMouseLeftButtonUp
    RaiseEvent ButtonClicked(Me, New WpfRibbonButtonClickEventArgs(RibbonEventEnum.NudgeRightStopped))
  End Sub

  Private Sub CmdAddSelectionToCompilation_Click(sender As Object, e As RoutedEventArgs) Handles CmdAddSelectionToCompilation.Click
    RaiseEvent ButtonClicked(Me, New WpfRibbonButtonClickEventArgs(RibbonEventEnum.AddSelectionToCompilation))
  End Sub

  Private Sub MainRibbon_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles MainRibbon.SizeChanged
    RaiseEvent ButtonClicked(Me, New WpfRibbonButtonClickEventArgs(RibbonEventEnum.SizeChanged))
  End Sub

  ''' <summary>
  ''' A visibility change is also handled by RibbonVisibilityChanged, so one change raises two
  ''' ButtonClicked events: SizeChanged and either RibbonExpanded or RibbonCollapsed.
  ''' </summary>
  Private Sub MainRibbon_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles MainRibbon.IsVisibleChanged
    RaiseEvent ButtonClicked(Me, New WpfRibbonButtonClickEventArgs(RibbonEventEnum.SizeChanged))
  End Sub

  Private Sub cmdPlayPause_Click(sender As Object, e As RoutedEventArgs) Handles cmdPlayPause.Click
    RaiseEvent ButtonClicked(Me, New WpfRibbonButtonClickEventArgs(RibbonEventEnum.PlayPause))
  End Sub

  Private Sub RibbonVisibilityChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles MainRibbon.IsVisibleChanged

    ' NewValue is a boxed Boolean; only True maps to RibbonExpanded and every other value counts
    ' as collapsed.
    Select Case e.NewValue
      Case True
        RaiseEvent ButtonClicked(Me, New WpfRibbonButtonClickEventArgs(RibbonEventEnum.RibbonExpanded))
      Case Else
        RaiseEvent ButtonClicked(Me, New WpfRibbonButtonClickEventArgs(RibbonEventEnum.RibbonCollapsed))
    End Select
  End Sub

  Private Sub UpdatesButton_Click(sender As Object, e As RoutedEventArgs) Handles UpdatesButton.Click
    ' Resolved against the application's install directory, not the working directory.
    Dim htmlFile = System.IO.Path.Combine(My.Application.Info.DirectoryPath, "Docs",
                                          "MLPlayback5VersionHistory.html")
    Try
      ' Starting a document path opens it with the shell's associated program. Any failure, such
      ' as a missing file, is shown in a message box instead of being thrown.
      System.Diagnostics.Process.Start(htmlFile)

    Catch exc As Exception
      MsgBox(String.Format("Could not open the Version History file {0} :{1}{2}.", htmlFile,
                           Environment.NewLine & Environment.NewLine, exc.Message),
             MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, My.Application.Info.Title)
    End Try
  End Sub

  ''' <summary>
  ''' Runs once the ribbon has loaded and applies the ribbon setup before the language and user are
  ''' set.
  ''' </summary>
  Private Sub Ribbon_Loaded(sender As Object, e As RoutedEventArgs)
    DevCompRibbon.SetupRibbon(sender, True)

    ' WPF elements format bound values such as dates as en-US unless Language is set, so this
    ' makes them follow the thread's current culture.
    Me.Language = Markup.XmlLanguage.GetLanguage(Thread.CurrentThread.CurrentCulture.Name)

    ' If the settings round tripping has messed it up, drop back to the Windows login
    My.User.InitializeWithWindowsUser()
  End Sub

  ''' <summary>
  ''' Passes on the original sender so listeners can see which drop-down was opened.
  ''' </summary>
  Private Sub MruButtonDropDown_Click(sender As Object, e As RoutedEventArgs)
    RaiseEvent MruButtonClicked(sender, EventArgs.Empty)
  End Sub

  Private Sub SeeAllLogsButton_Click(sender As Object, e As RoutedEventArgs) Handles SeeAllLogsButton.Click
    ' Raises MoreLogs with the button as sender rather than Me.
    RaiseEvent ButtonClicked(sender, New WpfRibbonButtonClickEventArgs(RibbonEventEnum.MoreLogs))
  End Sub

  Private Sub ApplicationMenu_PopupOpened(sender As Object, e As RoutedEventArgs)
  End Sub

  ''' <summary>
  ''' Copies the recent entry's ID, name, description and SQL connection into a new
  ''' LogConnectionInfo and awaits the view model's LoadLog. It returns without doing anything when
  ''' View has not been set.
  ''' </summary>
  Private Async Sub LoadMruLogFromRecentTab(obj As MruLog)
    If mView Is Nothing Then Exit Sub
    Dim conn As New LogConnectionInfo

    conn.DatabaseID = obj.ID
    conn.LogName = obj.Name
    conn.Description = obj.Description
    conn.SQLConnection = obj.SqlConnection

    ' The await resumes on the UI thread's context, so code after it could safely touch ribbon
    ' controls.
    Await mView.LoadLog(conn)
    End Sub
End Class
