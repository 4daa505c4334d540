' Defines the main form's nested data types and two list builders. RefreshMetadataFilters compares
' the event rows of the current view with the checked metadata filter nodes. It decides, for each
' row, whether it belongs in the viewport list, the two-day list or both, then removes, updates
' and adds list items rather than rebuilding either list. FillEpgListing queries the EPG table of
' the open log and groups the rows into an EpgTree of title, month, week, day-and-time and
' programme. It passes that tree to FillTreeviewFromNodeTree to build the TreeView. The about,
' options and nudge routines are small command handlers.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Xml.Schema
Imports System.Xml.Serialization
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Extensions
Imports GaldeLio.MLCore5
Imports DevComponents.WpfRibbon
Imports NAudio.Wave
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form
    Implements IMessageFilter

    Private Class MetadataTweet
        Property Account As String
        ''' <summary>
        ''' Assigning Nothing to a DateTime gives DateTime.MinValue, so a tweet built without the
        ''' constructor has that timestamp.
        ''' </summary>
        Property Timestamp As DateTime = Nothing
        Property TweetText As String

        Sub New(twitterAccount As String, tweetTime As DateTime, text As String)
            Account = twitterAccount
            Timestamp = tweetTime
            TweetText = text
        End Sub
    End Class

#Region "Variable Declarations"
    Private mbRefreshingMetadataFilters As Boolean

    ''' <summary>
    ''' The string properties default to "" rather than Nothing, so a programme with unset text
    ''' fields can be displayed without null checks; FillEpgListing fills every property except
    ''' ParentId.
    ''' </summary>
    Public Class EPGProgramme
        Property ID As Integer
        Property Reference As String = ""
        Property Title As String = ""
        Property Subtitle As String = ""
        Property Description As String = ""
        Property StartTime As DateTime
        Property EndTime As DateTime
        Property ParentId As Long = 0

    End Class

    ''' <summary>
    ''' One node of an in-memory tree keyed by display text; FillEpgListing builds it and
    ''' FillTreeviewFromNodeTree turns it into TreeView nodes.
    ''' </summary>
    Private Class EpgTree
        Public Tag As Object
        Public Title As String
        Public Nodes As IDictionary(Of String, EpgTree)
        Public Item As EPGProgramme
        ''' <summary>
        ''' A sorted node keeps its children ordered by key, while an unsorted node leaves them in
        ''' the order they were added; FillEpgListing sorts only the root, so titles are ordered but
        ''' everything below follows the StartTime order of the query.
        ''' </summary>
        Public Sub New(isSorted As Boolean)
            If isSorted Then
                Nodes = New SortedDictionary(Of String, EpgTree)()
            Else
                Nodes = New Dictionary(Of String, EpgTree)()
            End If
        End Sub

        Public Sub New(nodeTitle As String, isSorted As Boolean)
            Me.New(isSorted)
            Title = nodeTitle
        End Sub
    End Class

    Partial Private Class CurrentMetadataRow
        Property Type As [Event].EventTypeEnum
        Property SubType As [Event].EventSubTypeEnum
        Property Caption As String
        Property IconDataUrl As String
        Property ToolTip As String
        Property Colour As Color
        Property Source As Integer
        Property Value As String
        Property DisplayIndex As Integer
        Property Html As String
        Property IsHardware As Boolean

        Public Sub New()
            HardwareLines = New List(Of CurrentMetadataRow)
            TwitterAccounts = New List(Of CurrentMetadataRow)
        End Sub
    End Class

#End Region

    ''' <summary>
    ''' The flag stays True for the whole refresh. Rows are classified first and both lists changed
    ''' afterwards, so an item that still qualifies keeps its place and is only updated in place.
    ''' </summary>
    Private Sub RefreshMetadataFilters()
        mbRefreshingMetadataFilters = True
        Me.Cursor = Cursors.WaitCursor
        Dim viewportSelectedNodes As New List(Of TreeNode)
        Dim days2SelectedNodes As New List(Of TreeNode)

        ' Store the IDs currently in the lists (if any)
        Dim displayedMetadata = lvwMetadataViewport.Items.Cast(Of ListViewItem).Select(Function(k) CInt(CType(k.Tag, DataRow)("ID"))).ToList()
        Dim displayedMetadata2Days = lvwMetadata2Days.Items.Cast(Of ListViewItem).Select(Function(k) CInt(CType(k.Tag, DataRow)("ID"))).ToList()
        ' These copies start with every displayed ID and lose each one that still qualifies;
        ' whatever is left afterwards is removed from the lists.
        Dim remainingMetadata1 As New List(Of Integer)(displayedMetadata)
        Dim remainingMetadata2 As New List(Of Integer)(displayedMetadata2Days)

        ' Work out which metadata should be displayed
        Dim addMetadata1 As New List(Of DataRow)
        Dim addMetadata2 As New List(Of DataRow)
        Dim updateMetadata1 As New List(Of DataRow)
        Dim updateMetadata2 As New List(Of DataRow)
        Dim updateMetadataIds1 As New List(Of Integer)
        Dim updateMetadataIds2 As New List(Of Integer)

        ' Get the selected metadata
        GetSelectedMetadataIds(tvwMetadataFilterViewport.Nodes(0), viewportSelectedNodes)
        GetSelectedMetadataIds(tvwMetadataFilter2Days.Nodes(0), days2SelectedNodes)

        Dim processedEvents = mView.Events.Rows.Cast(Of DataRow)().ToList()
        For Each dr In processedEvents
            Dim id = CLng(dr("ID"))
            ' Events are matched against the checked nodes of each filter tree independently, so
            ' one row can appear in both lists.
            Dim inFilter1 As Boolean = EventIsInMetadataFilters(viewportSelectedNodes, dr)

            ' Check it also meets the view filter
            If CDate(dr("StartTime")).ToLocalTime > mView.CurrentDay.Add(mView.ViewportEnd) Then
                inFilter1 = False
            ElseIf Not IsDBNull(dr("EndTime")) Then
                If CDate(dr("EndTime")).ToLocalTime < mView.CurrentDay.Add(mView.ViewportStart) Then
                    inFilter1 = False
                End If
            End If

            Dim inFilter2 As Boolean = EventIsInMetadataFilters(days2SelectedNodes, dr)

            If inFilter1 OrElse inFilter2 Then

                ' An ID already on screen is queued for an in-place update, and a new one is
                ' queued for adding.
                If inFilter1 Then
                    If displayedMetadata.Contains(CInt(id)) Then
                        updateMetadata1.Add(dr)
                        updateMetadataIds1.Add(CInt(id))
                    Else
                        addMetadata1.Add(dr)
                    End If

                    remainingMetadata1.Remove(CInt(id))
                End If

                If inFilter2 Then
                    If displayedMetadata2Days.Contains(CInt(id)) Then
                        updateMetadata2.Add(dr)
                        updateMetadataIds2.Add(CInt(id))
                    Else
                        addMetadata2.Add(dr)
                    End If

                    remainingMetadata2.Remove(CInt(id))
                End If

            End If
        Next

        ' Remove items no longer required and update the rest
        lvwMetadataViewport.BeginUpdate()
        lvwMetadata2Days.BeginUpdate()
        ' Items whose ID is still in the remaining list are dropped; those queued for update are
        ' refreshed from their matching row through UpdateMetadataListViewItem.
        For Each lvwItem As ListViewItem In lvwMetadataViewport.Items
            Dim metadataId As Integer = CInt(CType(lvwItem.Tag, DataRow)("ID"))
            If remainingMetadata1.Contains(metadataId) Then
                'Remove
                lvwMetadataViewport.Items.Remove(lvwItem)
            Else
                If updateMetadataIds1.Contains(metadataId) Then
                    'Update
                    UpdateMetadataListViewItem(metadataId, lvwItem, updateMetadata1, lvwMetadataViewport)
                End If
            End If
        Next
        'And in 2 days list
        For Each lvwItem As ListViewItem In lvwMetadata2Days.Items
            Dim metadataId As Integer = CInt(CType(lvwItem.Tag, DataRow)("ID"))
            If remainingMetadata2.Contains(metadataId) Then
                'Remove
                lvwMetadata2Days.Items.Remove(lvwItem)
            Else
                If updateMetadataIds2.Contains(metadataId) Then
                    'Update
                    UpdateMetadataListViewItem(metadataId, lvwItem, updateMetadata2, lvwMetadata2Days)
                End If
            End If
        Next

        ' Add new items
        Dim newItems1 As New List(Of ListViewItem)
        ' The second argument is True only for the viewport list; a Nothing result means the row
        ' produced no item and it is skipped.
        For Each dr In addMetadata1
            Dim lvwItem = MetadataListViewItemFromDataRow(dr, True)
            If lvwItem IsNot Nothing Then newItems1.Add(lvwItem)
        Next
        Dim newItems2 As New List(Of ListViewItem)
        For Each dr In addMetadata2
            Dim lvwItem = MetadataListViewItemFromDataRow(dr, False)
            If lvwItem IsNot Nothing Then newItems2.Add(lvwItem)
        Next

        ' New items are added in one call and the list is sorted while updates are still
        ' suspended, so the list redraws once.
        lvwMetadataViewport.Items.AddRange(newItems1.ToArray)
        lvwMetadata2Days.Items.AddRange(newItems2.ToArray)
        lvwMetadataViewport.Sort()
        lvwMetadata2Days.Sort()

        lvwMetadataViewport.EndUpdate()
        lvwMetadata2Days.EndUpdate()

        Dim audioEvents1 = lvwMetadataViewport.Items.Count
        Dim audioEvents2 = lvwMetadata2Days.Items.Count

        txtMetadataFind.Enabled = (audioEvents1 > 0)
        ' Find is usable only when the list has items, and the button also needs search text.
        cmdMetadataFind.Enabled = (audioEvents1 > 0) AndAlso (txtMetadataFind.Text.Length <> 0)

        txtMetadataFind2Days.Enabled = (audioEvents2 > 0)
        cmdMetadataFind2Days.Enabled = (audioEvents2 > 0) AndAlso (txtMetadataFind2Days.Text.Length <> 0)

        ' FormatNumber with grouping gives text such as "1,234 events", and the singular is used
        ' only for exactly one.
        lblEventCountCurrentView.Text = FormatNumber(audioEvents1, 0, , , TriState.True) & If(audioEvents1 = 1, " event", " events")
        lblEventCount2Days.Text = FormatNumber(audioEvents2, 0, , , TriState.True) & If(audioEvents2 = 1, " event", " events")

        Me.Cursor = Cursors.Default
        mbRefreshingMetadataFilters = False
    End Sub

    Private Sub cmdAbout_Click(parameter As Object)
        ShowAboutBox()
    End Sub

    Private Sub ShowAboutBox()
        Using fAbout As New frmAbout()
            fAbout.Icon = Me.Icon
            fAbout.ShowDialog(Me)
        End Using
    End Sub

    Private Sub cmdAction_Click(parameter As Object)
        PerformAction()
    End Sub

    ''' <summary>
    ''' The action button of another version: this window has none, so there is nothing to perform.
    ''' </summary>
    Private Sub PerformAction()
    End Sub

    Private Sub btnConfig_Click(parameter As Object)
        ShowOptions()
    End Sub

    Private Sub ShowOptions()
        Using fOptions As New frmOptions()
            fOptions.ViewModel = mView
            ' The connection string is passed only when a log is open.
            If mView.IsLogOpen Then fOptions.ConnectionString = mView.CurrentLog.SQLConnection
            If fOptions.ShowDialog(Me) = DialogResult.OK Then
                ' Refresh preroll/postroll data in case something changed.
                Dim writer As New XmlSerializer(mPrePostRollTimes.GetType())
                Using ms As New MemoryStream(System.Text.Encoding.[Default].GetBytes(My.Settings.PrePostRollTimes))
                    mPrePostRollTimes = CType(writer.Deserialize(ms), List(Of PrePostRollTime))
                End Using
            End If
        End Using
    End Sub

    Private Sub NudgeView()
        ' Only -1 nudges left; every other value, including 0, nudges right.
        If mNudgeDirection = -1 Then
            mView.NudgeLeft()
        Else
            mView.NudgeRight()
        End If
    End Sub

#Region "EPG Browse"

    Private Sub FillEpgListing()
        Dim dtEpgData As DataTable = Nothing
        Dim tree As New EpgTree(True)
        Dim search = New UIViewModel.SearchParams
        Dim epgItems = 0

        If chkEpgFrom.Checked Then
            ' The start is cut to midnight of the chosen day; an unticked box uses MinValue so the
            ' range is open at that end.
            search.StartDate = New DateTime(dtEPGSearchStartDate.Value.Year, dtEPGSearchStartDate.Value.Month, dtEPGSearchStartDate.Value.Day, 0, 0, 0)
        Else
            search.StartDate = DateTime.MinValue
        End If
        If chkEpgUntil.Checked Then
            ' One day is added so the whole end day is included. For example, choosing the 5th
            ' gives an EndDate of the 6th at 00:00.
            Dim selectedDate = dtEPGSearchEndDate.Value.AddDays(1)
            search.EndDate = New DateTime(selectedDate.Year, selectedDate.Month, selectedDate.Day, 0, 0, 0)
        Else
            search.EndDate = DateTime.MaxValue
        End If

        search.Text = txtEpgSearch.Text

        Try
            ' Disable the goto button
            cmdGoToEpgProgramme.Enabled = False
            lblEpgCount.Text = ""
            lblEpgTitle.Text = ""
            lblEpgSubtitle.Text = ""
            lblEpgDescription.Text = ""

            lvwEPGEvents.BeginUpdate()
            ' Clearing the event list and the detail labels first means a failed query leaves no
            ' stale programme shown.
            lvwEPGEvents.Items.Clear()
            lvwEPGEvents.EndUpdate()

            tvwEpgItems.BeginUpdate()
            tvwEpgItems.Nodes.Clear()

            Using cn As New SqlConnection(mView.CurrentLog.SQLConnection)
                cn.Open()
                Using command As New SqlCommand()
                    command.Connection = cn

                    Dim sql = "SELECT ID, Reference, ProgrammeTitle, ProgrammeSubtitle, ProgrammeDescription, StartTime, EndTime FROM [EPG] WHERE "
                    ' Programmes are matched by overlap: one that starts before EndDate and ends
                    ' after StartDate qualifies even if it spans a range boundary. Dates are sent
                    ' as fixed-format strings and converted to datetime2 on the server.
                    sql += " ([StartTime] <= CONVERT(datetime2,@EndDate) AND [EndTime] >= CONVERT(datetime2, @StartDate))"

                    command.Parameters.AddWithValue("@StartDate", ToFixedFormat(search.StartDate, DateFormatEnum.dfYYYYMMDDHHMMSSFFF))
                    command.Parameters.AddWithValue("@EndDate", ToFixedFormat(search.EndDate, DateFormatEnum.dfYYYYMMDDHHMMSSFFF))

                    ' The optional time-of-day clauses compare only the time part, so they filter
                    ' every day in the date range the same way.
                    If search.UseStartTime Then
                        sql += " AND CAST(EndTime AS TIME) > CAST(@StartTime AS TIME)"
                        command.Parameters.AddWithValue("@StartTime", search.StartTime.ToString("hh\:mm\:ss"))
                    End If
                    If search.UseEndTime Then
                        sql += " AND CAST(StartTime AS TIME) < CAST(@EndTime AS TIME)"
                        command.Parameters.AddWithValue("@EndTime", search.EndTime.ToString("hh\:mm\:ss"))
                    End If
                    If Not String.IsNullOrWhiteSpace(search.Text) Then
                        sql += " AND ([ProgrammeTitle] LIKE @TextSearch OR [ProgrammeSubtitle] LIKE @TextSearch OR [ProgrammeDescription] LIKE @TextSearch)"
                        ' The % wrappers make this a contains-match across title, subtitle and
                        ' description.
                        command.Parameters.AddWithValue("@TextSearch", "%" & search.Text & "%")
                    End If

                    ' Rows are limited to the open log and ordered by StartTime, which sets the
                    ' order of the unsorted child nodes built below.
                    sql += " AND [LogId] = @LogId ORDER BY [StartTime]"
                    command.Parameters.AddWithValue("@LogId", mView.CurrentLog.DatabaseID)
                    command.CommandText = sql

                    dtEpgData = New DataTable()
                    dtEpgData.Load(command.ExecuteReader())
                End Using
            End Using
            epgItems = dtEpgData.Rows.Count

            For ix As Integer = 0 To epgItems - 1
                Dim row = dtEpgData.Rows(ix)
                Dim item As New EPGProgramme
                item.ID = CInt(row("ID"))
                item.Title = CStr(row("ProgrammeTitle"))
                item.Subtitle = CStr(row("ProgrammeSubTitle"))
                item.Description = CStr(row("ProgrammeDescription"))
                item.Reference = CStr(row("Reference"))
                With item
                    ' Stored times are parsed from text and converted with ToLocalTime, which
                    ' treats values parsed without a zone as UTC.
                    .StartTime = DateTime.Parse(CStr(row("StartTime"))).ToLocalTime()
                    .EndTime = DateTime.Parse(CStr(row("EndTime"))).ToLocalTime()
                End With

                ' Each level is created on first use and reused afterwards. This gives title, then
                ' month and year, then week, then day and times, then the programme.
                If Not tree.Nodes.ContainsKey(item.Title) Then tree.Nodes.Add(item.Title, New EpgTree(item.Title, False))
                Dim titleNode = tree.Nodes(item.Title)
                ' Five M's give the full month name, so the key reads like "March 2024" for a
                ' March programme.
                Dim monthKey = item.StartTime.ToString("MMMMM yyyy")
                If Not titleNode.Nodes.ContainsKey(monthKey) Then titleNode.Nodes.Add(monthKey, New EpgTree(monthKey, False))
                Dim monthNode = titleNode.Nodes(monthKey)
                Dim weekkey As String
                Dim weekd = New DateTime(item.StartTime.Ticks)
                ' Find monday
                Select Case weekd.DayOfWeek
                    Case DayOfWeek.Monday
                        ' leave me be...
                    Case DayOfWeek.Tuesday
                        weekd = weekd.AddDays(-1)
                    Case DayOfWeek.Wednesday
                        weekd = weekd.AddDays(-2)
                    Case DayOfWeek.Thursday
                        weekd = weekd.AddDays(-3)
                    Case DayOfWeek.Friday
                        weekd = weekd.AddDays(-4)
                    Case DayOfWeek.Saturday
                        weekd = weekd.AddDays(-5)
                    Case DayOfWeek.Sunday
                        weekd = weekd.AddDays(-6)
                End Select
                weekkey = "w/c " & weekd.Day & DateOrdinalSuffix(weekd.Day) & " " & weekd.ToString("MMMMM")
                If Not monthNode.Nodes.ContainsKey(weekkey) Then monthNode.Nodes.Add(weekkey, New EpgTree(weekkey, False))
                Dim weekNode = monthNode.Nodes(weekkey)

                ' The day key joins weekday, day with ordinal suffix, month and the start–end
                ' times, so programmes sharing a title and time slot share one node.
                Dim txTime = String.Format("{0} {1}{2} {3} ({4} - {5})", item.StartTime.ToString("ddd"), item.StartTime.Day, DateOrdinalSuffix(item.StartTime.Day), item.StartTime.ToString("MMMMM"), item.StartTime.ToString("HH:mm"), item.EndTime.ToString("HH:mm"))
                If Not weekNode.Nodes.ContainsKey(txTime) Then weekNode.Nodes.Add(txTime, New EpgTree(txTime, False))
                Dim timeNode = weekNode.Nodes(txTime)
                Dim titleItem = New EpgTree(False) With {.Item = item, .Title = item.Title, .Tag = item}
                ' Dictionary.Add raises an error if this time node already holds the same title,
                ' and the Catch below then reports it.
                timeNode.Nodes.Add(item.Title, titleItem)
            Next

            ' Add to node
            Dim rootNode As New TreeNode
            rootNode.Tag = "EPGROOT"
            rootNode.Text = "Programmes"
            rootNode.ImageIndex = EPG_IMG_INDEX_FOLDER_CLOSED
            rootNode.SelectedImageIndex = EPG_IMG_INDEX_FOLDER_CLOSED
            tvwEpgItems.Nodes.Add(rootNode)
            FillTreeviewFromNodeTree(tree, rootNode)
            rootNode.Expand()

            ' When only one title was found, its whole branch is expanded and the first programme
            ' is selected; otherwise the root is selected.
            If rootNode.Nodes.Count = 1 Then
                rootNode.Nodes(0).ExpandAll()
                SelectFirstProgrammeFromNode(rootNode)
            Else
                tvwEpgItems.SelectedNode = rootNode
            End If

        Catch ex As Exception
            ' Errors are reported to the user and also logged; the partial tree, if any, stays on
            ' screen.
            ReportError("reading EPG information from the database", ex, False)
            AppendException(DebugMode.Normal, ex)
        Finally
            ' The count is set in Finally so it always shows; it stays 0 if the query failed
            ' before the rows were counted.
            lblEpgCount.Text = "Found " & FormatNumber(epgItems, 0, , , TriState.True) & If(epgItems = 1, " item", " items")
            lblEpgCount.Visible = True
            ' This pairs with the BeginUpdate on the tree view, so the tree repaints whether or
            ' not an error occurred.
            tvwEpgItems.EndUpdate()
            If dtEpgData IsNot Nothing Then dtEpgData.Dispose()
        End Try
    End Sub

#End Region

End Class
