' Handles the main form's metadata context menu and its two metadata filter trees. Choosing play
' on a selected entry turns its row or event into a PlaybackEvent, moves the view's day and cursor
' to the event's start, and starts playback. FillMetadataFilterList rebuilds both filter trees
' with the same shape from the log's SQL database. Node keys pack the type and subtype ids. It
' then sizes the trees and rebuilds the ordered metadata display lists from logged events. The
' size handlers keep each tree as wide as its matching checkbox.
Imports System.Data.SqlClient
Imports GaldeLio.MLCore5
Imports GaldeLio.MLCore5.Event

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form
    Implements IMessageFilter

#Region "Playback Event Stuff"

    ''' <summary>
    ''' Does anything only when the view has an open log. The context menu's Tag holds the list it
    ''' was opened on, and that decides how the selected item becomes a PlaybackEvent.
    ''' </summary>
    Private Sub mnuMetadataPlay_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuMetadataPlay.Click
        If mView IsNot Nothing AndAlso mView.IsLogOpen = True Then
            Dim CurrentFilter As ListView = TryCast(cmsMetadataItem.Tag, ListView)
            Dim CurrentEvent As PlaybackEvent = Nothing
            ' Any failure in this block is swallowed, such as SelectedItems(0) throwing when
            ' nothing is selected. When no event was created, nothing plays.
            Try
                Dim SelectedRow As DataRow
                If CurrentFilter Is lvwMetadataViewport Then
                    ' Both metadata lists tag their items with a DataRow whose columns are read by
                    ' name. A DBNull EndTime becomes an empty Date?.
                    SelectedRow = TryCast(lvwMetadataViewport.SelectedItems(0).Tag, System.Data.DataRow)
                    CurrentEvent = New PlaybackEvent()
                    CurrentEvent.Description = CStr(SelectedRow("Description"))
                    CurrentEvent.Title = CStr(SelectedRow("Title"))
                    CurrentEvent.Artist = CStr(SelectedRow("Artist"))
                    CurrentEvent.StartTime = CDate(SelectedRow("StartTime"))
                    CurrentEvent.EndTime = If(IsDBNull(SelectedRow("EndTime")), Nothing, CType(SelectedRow("EndTime"), Date?))
                    ' ToLocalTime shifts the stored times to local time, and the end time only
                    ' when it has a value.
                    CurrentEvent.StartTime = CurrentEvent.StartTime.ToLocalTime()
                    If CurrentEvent.EndTime.HasValue = True Then
                        CurrentEvent.EndTime = CurrentEvent.EndTime.Value.ToLocalTime()
                    End If

                ElseIf CurrentFilter Is lvwMetadata2Days Then
                    ' Same mapping as the viewport branch, applied to the two-days list.
                    SelectedRow = TryCast(lvwMetadata2Days.SelectedItems(0).Tag, System.Data.DataRow)
                    CurrentEvent = New PlaybackEvent()
                    CurrentEvent.Description = CStr(SelectedRow("Description"))
                    CurrentEvent.Title = CStr(SelectedRow("Title"))
                    CurrentEvent.Artist = CStr(SelectedRow("Artist"))
                    CurrentEvent.StartTime = CDate(SelectedRow("StartTime"))
                    CurrentEvent.EndTime = If(IsDBNull(SelectedRow("EndTime")), Nothing, CType(SelectedRow("EndTime"), Date?))
                    CurrentEvent.StartTime = CurrentEvent.StartTime.ToLocalTime()
                    If CurrentEvent.EndTime.HasValue = True Then
                        CurrentEvent.EndTime = CurrentEvent.EndTime.Value.ToLocalTime()
                    End If

                ElseIf CurrentFilter Is lvwEvents Then
                    ' Event list items already carry a PlaybackEvent in their Tag, which is used
                    ' as is. A Tag of any other type gives Nothing.
                    CurrentEvent = TryCast(lvwEvents.SelectedItems(0).Tag, PlaybackEvent)
                End If

            Catch ex As Exception
            End Try
            If CurrentEvent Is Nothing = False Then
                ' Playback is stopped before the day or cursor is moved.
                If mView.IsPlaying = True Then mView.Stop()
                ' The day changes only when the event starts on neither the current day nor the
                ' day after. Example: with CurrentDay on the 10th, an event on the 10th or 11th
                ' keeps the day, while one on the 12th sets CurrentDay to its start time.
                If Not (CurrentEvent.StartTime.Year = mView.CurrentDay.Year And
                        CurrentEvent.StartTime.Month = mView.CurrentDay.Month And
                        CurrentEvent.StartTime.Day = mView.CurrentDay.Day) Then
                    Dim TestDate As Date = mView.CurrentDay.AddDays(1)
                    If Not (CurrentEvent.StartTime.Year = TestDate.Year And
                            CurrentEvent.StartTime.Month = TestDate.Month And
                            CurrentEvent.StartTime.Day = TestDate.Day) Then
                        mView.CurrentDay = CurrentEvent.StartTime
                    End If
                End If
                ' The cursor is placed after any day change. Playback then starts from it and the
                ' view centres on it.
                mView.CursorPosition = CurrentEvent.StartTime
                mView.Play() : mView.CentreViewOnCursorPosition()
            End If
        End If
    End Sub

#End Region

#Region "Filter Menu Fix"

    ''' <summary>
    ''' Keeps the viewport filter tree as wide as its checkbox whenever the checkbox resizes.
    ''' </summary>
    Private Sub chkMetadataFilter_SizeChanged(sender As Object, e As EventArgs) Handles chkMetadataFilter.SizeChanged
        Me.tvwMetadataFilterViewport.Width = chkMetadataFilter.Width
    End Sub

    ''' <summary>
    ''' Same width rule for the two-days filter tree.
    ''' </summary>
    Private Sub chkMetadataFilter2Days_SizeChanged(sender As Object, e As EventArgs) Handles chkMetadataFilter2Days.SizeChanged
        Me.tvwMetadataFilter2Days.Width = chkMetadataFilter2Days.Width
    End Sub

#End Region

#Region "Metadata Filter Menu"

    ''' <summary>
    ''' Needs mView.CurrentLog to be set, since its connection string, DatabaseID and Type are read
    ''' without checks.
    ''' </summary>
    Private Sub FillMetadataFilterList()
        ___BRDebug.EnterMethod2(DebugMode.Normal, "", "FillMetadataFilterList", "D:\Developer\Repos\MyriadLogging5\MLPlayback5\frmMain.vb", 4852)
        ' Nothing in this method adds to this list, and the display loops below iterate over it.
        Dim LoggedEvents As New List(Of LoggingEvent)
        ' Both trees are cleared first, so repeated calls rebuild them instead of appending.
        Me.tvwMetadataFilterViewport.Nodes.Clear()
        Me.tvwMetadataFilter2Days.Nodes.Clear()

        ' Builds each node's key as type id, "#", subtype id, "###", then the text. Example: type
        ' 1, subtype 5, text "X" gives the key "1#5###X". A null ParentNode adds the node at the
        ' tree's top level.
        Dim AddTreeNode As Func(Of TreeView, TreeNode, Integer, Integer, String, Boolean, TreeNode) =
            Function(Tree As TreeView, ParentNode As TreeNode, ParentTypeId As Integer, ParentSubTypeId As Integer,
                     NodeText As String, AddDefault As Boolean) As TreeNode
                Dim NewNode As TreeNode
                If ParentNode Is Nothing Then
                    NewNode = Tree.Nodes.Add(ParentTypeId & "#" & ParentSubTypeId & "###" & NodeText, NodeText)
                Else
                    NewNode = ParentNode.Nodes.Add(ParentTypeId & "#" & ParentSubTypeId & "###" & NodeText, NodeText)
                End If
                ' AddDefault sets the initial tick. Where the two trees differ (Metadata subtypes
                ' and Silence), only the viewport tree starts ticked.
                NewNode.Checked = AddDefault
                Return NewNode
            End Function

        Try
            ' Each tree gets an "All" root keyed "-1#-1###All". Every later node is added to both
            ' trees in the same place, so they keep the same shape.
            Dim MetadataNode As TreeNode = AddTreeNode(tvwMetadataFilterViewport, Nothing, -1, -1, "All", False)
            Dim MetadataNode2 As TreeNode = AddTreeNode(tvwMetadataFilter2Days, Nothing, -1, -1, "All", False)
            ' Each nested query opens its own connection while the outer reader is still open,
            ' because a SqlConnection without MARS serves only one open reader at a time.
            Using newSQLConnection As New SqlConnection(mView.CurrentLog.SQLConnection)
                newSQLConnection.Open()

                ' Event types come in Description order, and ids of zero or less are excluded.
                ' Only the Metadata, Silence and Hardware cases add nodes, and any other type is
                ' skipped.
                Using newSQLCommand As New SqlCommand("SELECT * FROM EventType WHERE TypeId > 0 ORDER BY Description", newSQLConnection)
                    Using newSQLDR As SqlDataReader = newSQLCommand.ExecuteReader
                        While newSQLDR.Read = True
                            ' Val returns a Double, which is compared against the enum values.
                            Select Case Val(newSQLDR("TypeId"))

                                Case EventTypeEnum.Metadata
                                    ' The literal type id 1 goes into the keys of Metadata nodes,
                                    ' 2 into Silence and 4 into Hardware.
                                    Dim MetadataNodeA As TreeNode = AddTreeNode(tvwMetadataFilterViewport, MetadataNode, 1, 0, "Metadata", False)
                                    Dim MetadataNode2A As TreeNode = AddTreeNode(tvwMetadataFilter2Days, MetadataNode2, 1, 0, "Metadata", False)

                                    Using newSQLConnection2 As New SqlConnection(mView.CurrentLog.SQLConnection)
                                        newSQLConnection2.Open()

                                        Using newSQLCommand2 As New SqlCommand("SELECT * FROM EventSubType WHERE TypeId = " & Val(newSQLDR("TypeId")) & " AND SubTypeId > 0 ORDER BY Description", newSQLConnection2)
                                            Using newSQLDR2 As SqlDataReader = newSQLCommand2.ExecuteReader
                                                While newSQLDR2.Read = True
                                                    ' The AudioStream subtype is left out when the log's
                                                    ' stream type is File.
                                                    If Not (Val(newSQLDR2("SubTypeId")) = EventSubTypeEnum.AudioStream AndAlso mView.CurrentLog.Type = LoggingAudioFormat.StreamType.File) Then
                                                        ' Appending "" turns a DBNull description into an
                                                        ' empty string before CStr.
                                                        Dim MetadataSubNodeA As TreeNode = AddTreeNode(tvwMetadataFilterViewport, MetadataNodeA, 1, CInt(Val(newSQLDR2("SubTypeId"))), CStr(newSQLDR2("Description") & ""), True)
                                                        Dim MetadataSubNode2A As TreeNode = AddTreeNode(tvwMetadataFilter2Days, MetadataNode2A, 1, CInt(Val(newSQLDR2("SubTypeId"))), CStr(newSQLDR2("Description") & ""), False)

                                                        ' A Twitter subtype node gets one child node per
                                                        ' captured account.
                                                        If Val(newSQLDR2("SubTypeId")) = EventSubTypeEnum.Twitter Then
                                                            Using newSQLConnection3 As New SqlConnection(mView.CurrentLog.SQLConnection)
                                                                newSQLConnection3.Open()
                                                                ' Reads this log's CaptureTwitterAccounts setting,
                                                                ' and only its first row is used.
                                                                Using newSQLCommand3 As New SqlCommand("SELECT [Value] FROM [LogSettings] WHERE [Name] = @Name AND [LogId] = @LogId ORDER BY [Name]", newSQLConnection3)
                                                                    newSQLCommand3.Parameters.AddWithValue("@Name", "MetadataCapture.CaptureTwitterAccounts")
                                                                    newSQLCommand3.Parameters.AddWithValue("@LogId", mView.CurrentLog.DatabaseID)
                                                                    Using newSQLDR3 As SqlDataReader = newSQLCommand3.ExecuteReader
                                                                        If newSQLDR3.Read Then
                                                                            ' The value is split on commas, and entries that are
                                                                            ' blank after trimming are dropped, but kept entries
                                                                            ' are not trimmed. Example: "a, ,b" gives "a" and
                                                                            ' "b", while "a, b" gives "a" and " b".
                                                                            Dim ValueArray() As String = (newSQLDR3("Value") & "").ToString.Split(CChar(","))
                                                                            Dim TwitterAccounts As IEnumerable(Of String) = ValueArray.Where(Function(s) s.Trim.Length <> 0)
                                                                            For Each AccountName As String In TwitterAccounts
                                                                                ' Account nodes use TWITTER_TAG_ID as their subtype
                                                                                ' id, under the Twitter subtype node.
                                                                                AddTreeNode(tvwMetadataFilterViewport, MetadataSubNodeA, 1, TWITTER_TAG_ID, AccountName, False)
                                                                                AddTreeNode(tvwMetadataFilter2Days, MetadataSubNode2A, 1, TWITTER_TAG_ID, AccountName, False)
                                                                            Next
                                                                        End If
                                                                    End Using
                                                                End Using
                                                            End Using
                                                        End If

                                                    End If
                                                End While
                                            End Using
                                        End Using
                                    End Using

                                Case EventTypeEnum.Silence
                                    AddTreeNode(tvwMetadataFilterViewport, MetadataNode, 2, 0, "Silence", True)
                                    AddTreeNode(tvwMetadataFilter2Days, MetadataNode2, 2, 0, "Silence", False)

                                Case EventTypeEnum.Hardware
                                    Dim MetadataNodeA As TreeNode = AddTreeNode(tvwMetadataFilterViewport, MetadataNode, 4, 0, "Hardware", False)
                                    Dim MetadataNode2A As TreeNode = AddTreeNode(tvwMetadataFilter2Days, MetadataNode2, 4, 0, "Hardware", False)

                                    Using newSQLConnection2 As New SqlConnection(mView.CurrentLog.SQLConnection)
                                        newSQLConnection2.Open()

                                        ' Hardware lines come from HardwareSubs for this log. The
                                        ' row ID becomes the subtype id, and the name falls back
                                        ' from LocalLineName to RemoteLineName when the local name
                                        ' is null.
                                        Using newSQLCommand2 As New SqlCommand("SELECT ID, ISNULL(LocalLineName, RemoteLineName) AS LINENAME FROM [HardwareSubs] WHERE LogId = " & Val(mView.CurrentLog.DatabaseID) & " ORDER BY LocalLineName, RemoteLineName", newSQLConnection2)
                                            Using newSQLDR2 As SqlDataReader = newSQLCommand2.ExecuteReader
                                                While newSQLDR2.Read = True
                                                    AddTreeNode(tvwMetadataFilterViewport, MetadataNodeA, 4, CInt(Val(newSQLDR2("ID"))), CStr(newSQLDR2("LINENAME") & ""), False)
                                                    AddTreeNode(tvwMetadataFilter2Days, MetadataNode2A, 4, CInt(Val(newSQLDR2("ID"))), CStr(newSQLDR2("LINENAME") & ""), False)
                                                End While
                                            End Using
                                        End Using
                                    End Using
                            End Select
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' Database errors are logged, and the trees keep whatever nodes were added before the
            ' failure.
            ___BRDebug.AppendException(DebugMode.Normal, ex)
        End Try

        'fix the visible height
        Dim NodeCount As Integer = 0
        ' Counts nodes from the viewport tree's "All" root via GetNodeCount and uses that count
        ' for both trees, since they share one shape. Example: ItemHeight 16 with 8 nodes gives
        ' 128, while 20 nodes would give 320, which is capped at 180.
        GetNodeCount(tvwMetadataFilterViewport.Nodes(0), NodeCount)
        tvwMetadataFilterViewport.Height = Min(tvwMetadataFilterViewport.ItemHeight * NodeCount, 180)
        tvwMetadataFilter2Days.Height = Min(tvwMetadataFilter2Days.ItemHeight * NodeCount, 180)

        'regenerate the metadata capture display information
        Dim DisplayIndex As Integer
        ' Takes only events with a Type above zero, ordered by their existing DisplayIndex.
        Dim SortedList As IOrderedEnumerable(Of LoggingEvent) = LoggedEvents.Where(Function(it) it.Type > 0).OrderBy(Function(it) it.DisplayIndex)
        For Each AddEvent In SortedList
            ' An event passes only if mView's enabled flag for its kind is set: stream metadata,
            ' DAB, now playing, Twitter or silence. Kinds without a flag pass these checks.
            If AddEvent.Type <> EventTypeEnum.Metadata OrElse AddEvent.SubType <> EventSubTypeEnum.AudioStream OrElse mView.StreamMetadataEnabled Then
                If AddEvent.Type <> EventTypeEnum.Metadata OrElse AddEvent.SubType <> EventSubTypeEnum.DAB OrElse mView.DABEnabled Then
                    If AddEvent.Type <> EventTypeEnum.Metadata OrElse AddEvent.SubType <> EventSubTypeEnum.NowPlaying OrElse mView.NowPlayingEnabled Then
                        If AddEvent.Type <> EventTypeEnum.Metadata OrElse AddEvent.SubType <> EventSubTypeEnum.Twitter OrElse mView.TwitterEnabled Then
                            If AddEvent.Type <> EventTypeEnum.Silence OrElse mView.SilenceEnabled Then
                                ' Hardware events and any event with the Twitter subtype are kept
                                ' out of the display list regardless of flags.
                                If AddEvent.Type <> EventTypeEnum.Hardware AndAlso
                                   AddEvent.SubType <> EventSubTypeEnum.Twitter Then
                                    mMetadataDisplay.Add(AddEvent)
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next

        ' DisplayIndex fixes the list order: NowPlaying 1, AudioStream 2, DAB 3, Twitter 4,
        ' Silence 5, Hardware 6. A Metadata subtype outside these four keeps the value left from
        ' the previous item, or 0 for the first.
        For Each AddEvent In mMetadataDisplay
            Select Case CType(AddEvent.Type, EventTypeEnum)
                Case EventTypeEnum.Metadata
                    Select Case CType(AddEvent.SubType, EventSubTypeEnum)
                        Case EventSubTypeEnum.NowPlaying
                            DisplayIndex = 1
                        Case EventSubTypeEnum.AudioStream
                            DisplayIndex = 2
                        Case EventSubTypeEnum.DAB
                            DisplayIndex = 3
                        Case EventSubTypeEnum.Twitter
                            DisplayIndex = 4
                    End Select
                Case EventTypeEnum.Silence
                    DisplayIndex = 5
                Case EventTypeEnum.Hardware
                    DisplayIndex = 6
            End Select
            AddEvent.DisplayIndex = DisplayIndex
        Next
        ' Sorts ascending by the index just assigned.
        mMetadataDisplay.Sort(Function(a, b) a.DisplayIndex.CompareTo(b.DisplayIndex))

        ' Each display event is copied field by field into a new CurrentMetadataRow.
        For Each AddEvent In mMetadataDisplay
            Dim NewRow As New CurrentMetadataRow
            NewRow.Type = AddEvent.Type
            NewRow.SubType = AddEvent.SubType
            NewRow.Caption = AddEvent.Description
            NewRow.Colour = AddEvent.Colour
            NewRow.Source = AddEvent.Source
            NewRow.DisplayIndex = AddEvent.DisplayIndex
            mMetadataRows.Add(NewRow)
        Next
        ' The rows then get their own order, in which AudioStream is 1 and NowPlaying 2, the
        ' reverse of the display list above. DAB, Twitter, Silence and Hardware keep the same
        ' numbers.
        For Each AddEvent In mMetadataRows
            Select Case AddEvent.Type
                Case EventTypeEnum.Metadata
                    Select Case AddEvent.SubType
                        Case EventSubTypeEnum.AudioStream
                            AddEvent.DisplayIndex = 1
                        Case EventSubTypeEnum.DAB
                            AddEvent.DisplayIndex = 3
                        Case EventSubTypeEnum.NowPlaying
                            AddEvent.DisplayIndex = 2
                        Case EventSubTypeEnum.Twitter
                            AddEvent.DisplayIndex = 4
                    End Select
                Case EventTypeEnum.Hardware
                    AddEvent.DisplayIndex = 6
                Case EventTypeEnum.Silence
                    AddEvent.DisplayIndex = 5
            End Select
        Next

        ' Both trees are fully expanded so every node shows within the height set above.
        Me.tvwMetadataFilterViewport.ExpandAll()
        Me.tvwMetadataFilter2Days.ExpandAll()
        ___BRDebug.ExitMethod2(DebugMode.Normal, "", "FillMetadataFilterList", "D:\Developer\Repos\MyriadLogging5\MLPlayback5\frmMain.vb", 5086)
    End Sub

#End Region

End Class
