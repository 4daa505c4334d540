Imports System.Net
Imports System.Text.RegularExpressions
Imports GaldeLio.Common5
Imports GaldeLio.MLCore5
Imports GaldeLio.MLCore5.[Event]
Imports Point = System.Drawing.Point

Partial Public Class frmMain
    Inherits Form
    Implements IMessageFilter


#Region "Members"

#End Region


#Region "Constants"
#End Region

#Region "Members"

#End Region


#Region "Metadata stuff"

    ''' <summary>
    ''' Pushes mMetadataHtml into the webMetadata browser, but only when it differs from the text
    ''' last pushed. sLast is a Static local, so it keeps its value between calls. The browser is
    ''' first sent to about:blank, then given an empty styled html/body skeleton, and finally the
    ''' metadata is placed inside that body.
    ''' </summary>
    Private Sub FinaliseHtml()
        Static sLast As String = String.Empty
        If mMetadataHtml <> sLast Then
            Try
                'Set HTML content to metadata window
                'Don't remove this next line or it will then work until you double click a docked rtichtextbox
                webMetadata.Navigate("about:blank")
                ' This builds a bare html element whose body sets zero margin and padding and a
                ' Tahoma font. Adding an empty string as content makes the body serialize with an
                ' explicit closing tag instead of as a self-closing element.
                Dim headerHTML = New XElement("html")
                Dim doc = headerHTML
                Dim body = New XElement("body")
                body.Add(New XAttribute("style", "margin:0px;padding:0px;font-family:Tahoma;font-size:6px"))
                body.Add("")
                doc.Add(body)

                Dim headerAndHTML = doc 'like this so one can put a break point to check the header content
                webMetadata.Document.Write(headerAndHTML.ToString)
                ' InnerHtml is set after the skeleton is written, so the metadata sits inside the
                ' styled body and picks up its margin and font settings.
                webMetadata.Document.Body.InnerHtml = mMetadataHtml
                ' sLast is recorded only after the write succeeds, so a failed attempt is retried
                ' on the next call even when the text has not changed.
                sLast = mMetadataHtml
            Catch ex As Exception
                ' Exceptions are logged and swallowed, and the browser keeps whatever it last
                ' showed.
                AppendException(___BRDebug.DebugMode, ex)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Builds a three-cell row: an icon, the caption, and a red badge that shows the description
    ''' with the tooltip as its hover title. When the description is exactly "-", the third cell is
    ''' left empty. All three text values are inserted as-is, so any markup in them is rendered.
    ''' </summary>
    Private Function AddSilenceRowHtml(imageDataUrl As String, caption As String, description As String, tooltip As String) As String
        Dim html As String = "<tr style='height:18px'><td style='width:18px'><img src='" & imageDataUrl & "'/></td><td style='width:180px;font-size:9pt'>" & caption & "</td><td style='font-size:9pt'>"
        If description <> "-" Then
            html &= "<span style='background-color:red;color:white;padding:1px' title='" & tooltip & "'>" & description & "</span>"
        End If
        html &= "</td></tr>"
        Return html
    End Function


    ''' <summary>
    ''' Builds a three-cell row of icon, caption and description. Only the description is
    ''' HTML-encoded, so for example "A&amp;B" is shown literally as "A&amp;B". The caption and
    ''' tooltip go in unencoded.
    ''' </summary>
    Private Function AddRowHtml(imageDataUrl As String, caption As String, description As String, tooltip As String) As String

        'Start a table row
        Return "<tr style='height:18px;width:10px'><td style='width:18px'><img src='" & imageDataUrl & "'/></td><td style='width:180px;font-size:9pt;text-overflow:ellipsis'>" & caption & "</td><td style='font-size:9pt'><span title='" & tooltip & "'>" & WebUtility.HtmlEncode(description) & "</span></td></tr>"

    End Function

    ''' <summary>
    ''' Returns a "Hardware" header row followed by one indented row per entry in row.HardwareLines,
    ''' in list order. Lines whose Value equals "ON" get imageDataUrl and normal text. Every other
    ''' value, including an empty one, gets disabledImageDataUrl and light-gray text. The caption is
    ''' encoded both for the hover title and for the visible text.
    ''' </summary>
    Private Function AddHardwareSectionHtml(captionImageDataUrl As String, imageDataUrl As String,
                                            disabledImageDataUrl As String, row As CurrentMetadataRow) As String
        Dim html As String =
                String.Format(
                    "<tr style='height:18px;width:10px'><td style='width:18px'><img src='{0}'/></td><td style='width:180px;font-size:9pt'>Hardware</td><td></tr>",
                    captionImageDataUrl)
        'Create a row for each hardware line
        For Each hardwareLine As CurrentMetadataRow In row.HardwareLines
            If hardwareLine.Value = "ON" Then
                html &=
                         "<tr style='height:18px'><td style='width:18px'></td><td style='width:180px;font-size:9pt'><img src='" &
                         imageDataUrl & "'/><span style='padding-left:5px;display:inline-block;vertical-align:middle;text-overflow:ellipsis' title='" &
                         WebUtility.HtmlEncode(hardwareLine.Caption) & "'>" & WebUtility.HtmlEncode(hardwareLine.Caption) &
                         "</span></td></tr>"
            Else
                html &=
                         "<tr style='height:18px'><td style='width:18px'></td><td style='width:180px;font-size:9pt'><img src='" &
                         disabledImageDataUrl &
                         "'/><span style='color:lightgray;padding-left:5px;display:inline-block;vertical-align:middle;text-overflow:ellipsis' title='" &
                         WebUtility.HtmlEncode(hardwareLine.Caption) & "'>" & WebUtility.HtmlEncode(hardwareLine.Caption) &
                         "</span></td></tr>"
            End If
        Next
        Return html
    End Function


    ''' <summary>
    ''' Returns the header row for the Twitter section, using an inline data-URL image as its icon.
    ''' </summary>
    Private Function AddTwitterHeaderHtml() As String
        Return String.Format("<tr style='height:18px;width:10px'><td><img src='{0}'/></td><td style='width:180px;font-size:9pt'>Twitter</td><td></tr>", "data:image/gif;base64,R0lGODlhEAAQAPcAAAAAAACs7QWt7Qqu7Q+w7hWy7hq07h217zC78DS88Dy/8UHB8UXC8UrE8k3F8lXH81nI817K82vO9G/Q9HLR9XnT9YbX9ozZ9pbc953f96Dg+Kfi+Kzk+bbm+bXm+rro+r3p+sXs+sfs+8nt+83u+9Dv+9Xx/Njy/OT2/en3/QAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAACH5BAEAAP8ALAAAAAAQABAAAAh1AP8JHEiwoEGCKTRkQEHwgkEQBAIEGFChgYkRASgUNCCxowINJyQi6CCwRMeOEAQu6HgggoSTEj/8I9EAps0AJAQWuHlywMAPEXkGeEAQggChIQhaEBrhIQObCQyOmDAAZoOCIxwcPYlgw0GBHjBg4PC17NeAADs=")
    End Function

    ''' <summary>
    ''' Builds one table row for a single tweet: the account name beside imageDataUrl, followed by a
    ''' cell holding the optional timestamp and the tweet text.
    ''' </summary>
    Private Function AddTwitterSectionHtml(captionImageDataUrl As String, imageDataUrl As String,
                                           disabledImageDataUrl As String, tweet As MetadataTweet) As String

        ' Every "@" and ":" is removed from the account name, so "@news:" becomes "news".
        Dim strippedAccountName As String = tweet.Account.Replace("@", "").Replace(":", "")
        Dim timeText As String = ""
        ' Keeps only the text after the first colon and encodes it, overwriting tweet.TweetText.
        ' For example, "news: hi" becomes " hi". With no colon, IndexOf returns -1, so the
        ' substring starts at 0 and the whole text is kept. The encoded text is what
        ' PreFormatHtmlForMetadata then scans for links.
        tweet.TweetText = WebUtility.HtmlEncode(tweet.TweetText.Substring(tweet.TweetText.IndexOf(":") + 1))

        If Not tweet.Timestamp.Equals(DateTime.MinValue) Then
            ' The timestamp is formatted with the default DateTime.ToString for the current
            ' culture and separated from the text by a space.
            timeText = tweet.Timestamp.ToString & " "

            'Also, if real tweets have been passed we want to linkify any URLs/Handles and emojify any emotes
            'Fake tweets have no Timestamp as they build them up from the track name
            PreFormatHtmlForMetadata(tweet)
        End If

        Dim html As String

        html = "<tr style='height:18px'><td style='width:18px'></td><td style='width:180px;font-size:9pt'><img src='" &
                     imageDataUrl & "'/><span style='padding-left:5px;display:inline-block;vertical-align:middle;text-overflow:ellipsis' title='" &
                     WebUtility.HtmlEncode(strippedAccountName) & "'>" & WebUtility.HtmlEncode(strippedAccountName) &
                     "</span><td style='font-size:9pt'>" & timeText & tweet.TweetText & "</td></td></tr>"

        Return html
    End Function



    Private Sub PreFormatHtmlForMetadata(ByRef theTweet As MetadataTweet)

        'Linkify any embedded web links

        Dim urlMatches = From mt As Match In Regex.Matches(theTweet.TweetText, "http[s]?://t.co/[\w]*")
                         Order By mt.Index Descending
        Dim urlMatch As Match
        For Each urlMatch In urlMatches
            If urlMatch.Success Then
                ' The URL becomes both the href and the visible text of an anchor. The inline
                ' mouse handlers turn it red on hover and back to cornflowerblue when the pointer
                ' leaves.
                theTweet.TweetText = Replace(theTweet.TweetText, urlMatch.Value,
                                             String.Format("<a onmouseover=""this.style.color='red'"" onmouseout=""this.style.color='cornflowerblue'"" title='Open link' href=""{0}"" target=""_blank"">{1}</a>", urlMatch.Value, urlMatch.Value))
            Else
                theTweet.TweetText = WebUtility.HtmlEncode(theTweet.TweetText)
            End If
        Next urlMatch

        'Linkify any embedded @usernames
        Dim usernameMatches = From tt As Match In Regex.Matches(theTweet.TweetText, "@[a-zA-Z0-9_]{1,15}")
                              Order By tt.Index Descending
        Dim tweetMatch As Match
        For Each tweetMatch In usernameMatches
            If tweetMatch.Success Then
                theTweet.TweetText = Replace(theTweet.TweetText, tweetMatch.Value,
                                             "<a onmouseover=""this.style.color='red'"" onmouseout=""this.style.color='cornflowerblue'"" title='open twitter account page' href='https://www.twitter.com/" & tweetMatch.Value.Replace("@", "").Replace(":", "") & "' target='_blank'>" & WebUtility.HtmlEncode(tweetMatch.Value.Replace(":", "")) & "</a>")
            Else
                theTweet.TweetText = WebUtility.HtmlEncode(theTweet.TweetText)
            End If
        Next tweetMatch

    End Sub

    ''' <summary>
    ''' Clears mMetadataDisplay and then, if mView.HardwareSubs has any rows, appends a single
    ''' Hardware row to mMetadataRows. That row holds one child line per data row, sorted by
    ''' caption. When the table is empty, nothing is added.
    ''' </summary>
    Private Sub LoadMetadataHardwareSubs()

        mMetadataDisplay.Clear()
        Dim hardwareSubs As DataTable = mView.HardwareSubs
        If hardwareSubs.Rows.Count = 0 Then
            Return
        End If

        Dim row = New CurrentMetadataRow
        With row
            .Type = EventTypeEnum.Hardware
            .IsHardware = True
            .IconDataUrl = ""
            For Each hrd As DataRow In hardwareSubs.Rows
                Dim newLine = New CurrentMetadataRow
                ' A null LINENAME becomes "Unnamed H/w Line", and a null LocalColour becomes
                ' white. Otherwise the integer is read as an ARGB colour. ID is converted without
                ' a null check, so every data row needs an ID.
                newLine.Caption = If(IsDBNull(hrd("LINENAME")), "Unnamed H/w Line", CStr(hrd("LINENAME")))
                newLine.Colour = If(IsDBNull(hrd("LocalColour")), Color.White, Color.FromArgb(CInt(hrd("LocalColour"))))
                newLine.Source = CInt(hrd("ID"))
                .HardwareLines.Add(newLine)
            Next

            'Order the lines alphabetically
            .HardwareLines.Sort(Function(a, b) String.Compare(a.Caption, b.Caption))

        End With
        mMetadataRows.Add(row)

    End Sub

    ''' <summary>
    ''' Runs only when Twitter is enabled. It appends a single Twitter parent row whose children are
    ''' the accounts returned by the view, sorted by caption. The parent row is still added when the
    ''' account list is empty.
    ''' </summary>
    Private Sub LoadMetadataTwitterAccounts()

        If mView.TwitterEnabled Then
            Dim accounts As List(Of String) = mView.GetTwitterAccounts
            Dim row = New CurrentMetadataRow
            With row
                .Type = EventTypeEnum.MajorEvent
                .SubType = EventSubTypeEnum.Twitter
                .IsTwitter = True

                For Each account As String In accounts
                    Dim newAccount = New CurrentMetadataRow
                    With newAccount
                        .Type = EventTypeEnum.MajorEvent
                        .SubType = EventSubTypeEnum.Twitter
                        .Caption = account
                    End With
                    row.TwitterAccounts.Add(newAccount)
                Next

                'Order the accounts alphabetically
                .TwitterAccounts.Sort(Function(a, b) String.Compare(a.Caption, b.Caption))

            End With
            mMetadataRows.Add(row)
        End If

    End Sub

    ''' <summary>
    ''' The drag handler is detached from the outgoing document; DocumentCompleted attaches it again
    ''' to the new body. The URL is then lowercased and checked, and any navigation other than
    ''' about:blank or an http/https t.co link is cancelled. Username links to twitter.com are
    ''' therefore blocked inside this control.
    ''' </summary>
    Private Sub webMetadata_Navigating(sender As Object, e As WebBrowserNavigatingEventArgs) Handles webMetadata.Navigating
        If webMetadata?.Document?.Body IsNot Nothing Then
            RemoveHandler webMetadata.Document.Body.Drag, AddressOf OnWebBrowserDrag

        End If
        Dim url = e.Url.ToString.ToLower
        If Not url.StartsWith("about:blank") AndAlso Not url.StartsWith("http://t.co/") AndAlso Not url.StartsWith("https://t.co/") Then
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' After every load that completes in the control, this rewrites the same styled skeleton and
    ''' mMetadataHtml. That restores the metadata view after any navigation, including the
    ''' about:blank load started by FinaliseHtml.
    ''' </summary>
    Private Sub webMetadata_DocumentCompleted(sender As Object, e As WebBrowserDocumentCompletedEventArgs) Handles webMetadata.DocumentCompleted
        Try
            Dim headerHTML = New XElement("html")
            Dim doc = headerHTML
            Dim body = New XElement("body")
            body.Add(New XAttribute("style", "margin:0px;padding:0px;font-family:Tahoma;font-size:6px"))
            body.Add("")
            doc.Add(body)

            Dim headerAndHTML = doc 'like this so one can put a break point to check the header content
            webMetadata.Document.Write(headerAndHTML.ToString)
            webMetadata.Document.Body.InnerHtml = mMetadataHtml
        Catch ex As Exception
            AppendException(___BRDebug.DebugMode, ex)
        End Try

        ' This line sits outside the Try block, so the drag blocker is attached even if writing
        ' the document failed. It pairs with the RemoveHandler call in the Navigating handler.
        AddHandler webMetadata.Document.Body.Drag, AddressOf OnWebBrowserDrag

    End Sub

    ''' <summary>
    ''' Setting ReturnValue to False cancels drag operations that start inside the HTML document.
    ''' </summary>
    Private Sub OnWebBrowserDrag(ByVal sender As Object, ByVal e As HtmlElementEventArgs)
        e.ReturnValue = False
    End Sub


    ''' <summary>
    ''' Moves the first selected item up one place by removing it and reinserting it at index - 1;
    ''' for example, an item at index 3 moves to index 2. BeginUpdate/EndUpdate stops the list
    ''' repainting between the remove and the insert. The item is then reselected and the list
    ''' refocused so the selection stays visible.
    ''' </summary>
    Private Sub cmdCompilationItemUp_Click(sender As Object, e As EventArgs) Handles cmdCompilationItemUp.Click
        If lvwCompilation.SelectedItems Is Nothing OrElse lvwCompilation.SelectedItems.Count = 0 Then
            Return
        End If
        Dim item = lvwCompilation.SelectedItems(0)
        Dim index As Integer = item.Index
        lvwCompilation.BeginUpdate()
        lvwCompilation.Items.Remove(item)
        lvwCompilation.Items.Insert(index - 1, item)
        lvwCompilation.SelectedItems.Clear()
        item.Selected = True
        lvwCompilation.EndUpdate()
        lvwCompilation.Focus()

    End Sub

    ''' <summary>
    ''' This works like the up button but reinserts at index + 1. In a list of five items, the item
    ''' at index 2 is removed, leaving four, and is reinserted at index 3, which puts it just after
    ''' its former neighbour.
    ''' </summary>
    Private Sub cmdCompilationItemDown_Click(sender As Object, e As EventArgs) Handles cmdCompilationItemDown.Click
        If lvwCompilation.SelectedItems Is Nothing OrElse lvwCompilation.SelectedItems.Count = 0 Then
            Return
        End If
        Dim item = lvwCompilation.SelectedItems(0)
        Dim index As Integer = item.Index
        lvwCompilation.BeginUpdate()
        lvwCompilation.Items.Remove(item)
        lvwCompilation.Items.Insert(index + 1, item)
        lvwCompilation.SelectedItems.Clear()
        item.Selected = True
        lvwCompilation.EndUpdate()
        lvwCompilation.Focus()

    End Sub

    ''' <summary>
    ''' Recomputes the up/down button state each time the selection changes.
    ''' </summary>
    Private Sub lvwCompilation_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lvwCompilation.SelectedIndexChanged
        EnableCompilationUpDownButtons()
    End Sub

    ''' <summary>
    ''' Starts a drag of the selected events once the pointer has moved far enough. The Static
    ''' epgMouseDown takes the location of the first event ever received and is then updated on
    ''' every real move. A drag needs mbSearchStartDrag to be set and a move of at least 4 pixels on
    ''' either axis from mLastListviewMouseEvent. For example, moving from (10,10) to (13,12) is
    ''' ignored, while moving to (14,10) starts the drag.
    ''' </summary>
    Private Sub lvwEvents_MouseMove(sender As Object, e As MouseEventArgs) Handles lvwEvents.MouseMove

        Static epgMouseDown As Point = e.Location

        If epgMouseDown.X <> e.X OrElse epgMouseDown.Y <> e.Y Then
            'bigger of a move than a simple click
            If mbSearchStartDrag Then
                'Ignore moves below the drag threshold of 4 pixels
                If Not (Math.Abs(mLastListviewMouseEvent.X - e.Location.X) < 4 AndAlso
                        Math.Abs(mLastListviewMouseEvent.Y - e.Location.Y) < 4) Then
                    Dim xs As New List(Of PlaybackEvent)
                    For Each item As ListViewItem In lvwEvents.SelectedItems
                        xs.Add(CType(item.Tag, PlaybackEvent))
                    Next
                    ' The payload is a List(Of PlaybackEvent) built from the item Tags, offered as
                    ' Copy. Clearing the flag afterwards limits each press to a single drag.
                    lvwEvents.DoDragDrop(xs, DragDropEffects.Copy)
                    mbSearchStartDrag = False
                End If
            End If

            epgMouseDown = e.Location
        End If

    End Sub

    ''' <summary>
    ''' The context menu's Tag identifies which list opened it. Selected items are turned into
    ''' PlaybackEvents, either rebuilt from DataRows for the two metadata lists or taken directly
    ''' from the Tags in lvwEvents. Each one is checked, and every valid event becomes a time range
    ''' widened by pre/post-roll. Rejected events are reported, and the compilation dialog then
    ''' opens with whatever ranges passed, even if there are none.
    ''' </summary>
    Private Sub mnuMetadataExport_Click(sender As Object, e As EventArgs) Handles mnuMetadataExport.Click
        Dim listview As ListView = TryCast(cmsMetadataItem.Tag, ListView)
        If listview Is Nothing OrElse listview.SelectedItems Is Nothing OrElse listview.SelectedItems.Count = 0 Then
            Return
        End If

        Cursor = Cursors.WaitCursor

        'Check everything is OK with selected events
        Dim timeRanges As List(Of CompilationTimeRange) = New List(Of CompilationTimeRange)
        Dim errors As List(Of String) = New List(Of String)
        Dim item As PlaybackEvent = Nothing
        Dim row As DataRow
        Dim items = New List(Of PlaybackEvent)
        Try
            If listview Is lvwMetadataViewport Then
                For Each lvItem As ListViewItem In listview.SelectedItems
                    row = TryCast(lvItem.Tag, DataRow)
                    ' Concatenating a field with "" turns DBNull into an empty string. StartTime
                    ' must be present, while a null EndTime becomes Nothing and is rejected later.
                    item = New PlaybackEvent With {.Description = row("Description") & "",
                                                    .Title = row("Title") & "",
                                                    .Artist = row("Artist") & "",
                                                    .StartTime = CDate(row("StartTime")),
                                                    .EndTime = If(IsDBNull(row("EndTime")), Nothing, CType(row("EndTime"), Date?))}
                    items.Add(item)

                Next
            ElseIf listview Is lvwMetadata2Days Then
                For Each lvItem As ListViewItem In listview.SelectedItems
                    row = TryCast(lvItem.Tag, DataRow)
                    item = New PlaybackEvent With {.Description = row("Description") & "",
                                                    .Title = row("Title") & "",
                                                    .Artist = row("Artist") & "",
                                                    .StartTime = CDate(row("StartTime")),
                                                    .EndTime = If(IsDBNull(row("EndTime")), Nothing, CType(row("EndTime"), Date?))}
                    items.Add(item)

                Next
            ElseIf listview Is lvwEvents Then
                For Each lvItem As ListViewItem In listview.SelectedItems
                    item = TryCast(lvItem.Tag, PlaybackEvent)
                    items.Add(item)
                Next
            End If
        Catch ex As Exception
            'Possible error when embedded resx clips and internal gif clips are shown together and the user clicks on a 'logo' next to times before getting to lvwevents
            AppendException(___BRDebug.DebugMode, ex)
            ' Items built before the exception are still validated and exported.
            errors.Add(ex.Message)
        End Try
        For Each anItem As PlaybackEvent In items
            If Not anItem.EndTime.HasValue Then
                errors.Add($"{anItem.StartTime} {anItem.DisplayText} does not have an end time.")
                Continue For
            End If
            ' The roll is looked up by event type and subtype and applied to both ends of the
            ' range.
            Dim preRoll As TimeSpan = GetPrePostRollTime(CInt(anItem.Type), CInt(anItem.SubType))
            'CompilationItem's only have seconds resolution, so don't go too tight or the recording ends 
            'facter than the sweeper ends!
            Dim smallest As TimeSpan = TimeSpan.FromSeconds(1)
            ' The span tested is the duration plus twice the roll. For example, a 0.4 s event with
            ' a 0.2 s roll gives 0.8 s, which is rejected; with a 0.5 s roll it gives 1.4 s, which
            ' is accepted.
            If anItem.EndTime + preRoll - (anItem.StartTime - preRoll) <= smallest Then
                errors.Add($"{anItem.StartTime} {anItem.DisplayText} is shorter than the minimum allowed export time of " & smallest.ToString)
                Continue For
            End If
            ' Both ends are converted to local time before the roll is applied, and the event's
            ' display text is recorded as the range source.
            Dim newRange As CompilationTimeRange = New CompilationTimeRange With {
                .StartTime = anItem.StartTime.ToLocalTime - preRoll,
                .EndTime = anItem.EndTime.Value.ToLocalTime + preRoll,
                .Source = anItem.DisplayText}
            timeRanges.Add(newRange)
        Next

        If errors.Count Then
            ' With more than ten rejects, only the count is shown, which keeps the message box a
            ' manageable size.
            If errors.Count > 10 Then
                MsgBox($"You cannot export {errors.Count} of the selected items.", MsgBoxStyle.Exclamation, My.Application.Info.Title)
            Else
                MsgBox($"You cannot export the following {errors.Count} items:{Environment.NewLine}{Environment.NewLine}{Join(errors.ToArray, Environment.NewLine)}", MsgBoxStyle.Exclamation, My.Application.Info.Title)
            End If
        End If
        ' Using disposes the dialog once the modal ShowDialog call returns.
        Using compilationForm = New frmCompilation()
            compilationForm.lblBannerText.Text = "Export"
            compilationForm.View = mView
            compilationForm.CompilationTimeRanges = timeRanges
            compilationForm.LogInfo = mView.CurrentLog
            compilationForm.ShowDialog(Me)
        End Using
        Cursor = Cursors.Default

    End Sub

    ''' <summary>
    ''' Shows a wait cursor around the synchronous search.
    ''' </summary>
    Private Sub cmdEPGSearch_Click(sender As Object, e As EventArgs) Handles cmdEPGSearch.Click
        Cursor = Cursors.WaitCursor
        EpgSearch()
        Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Runs only while a log is open. FillEpgListing is run through Invoke on the form's UI thread
    ''' and waits until it finishes, with debug trace calls on either side.
    ''' </summary>
    Private Sub EpgSearch()
        If mView IsNot Nothing AndAlso mView.IsLogOpen Then
            ___BRDebug.EnterMethod2(DebugMode.Normal, "")
            Me.Invoke(New MethodInvoker(AddressOf FillEpgListing))
            ___BRDebug.ExitMethod2(DebugMode.Normal, "")
        End If
    End Sub

    ''' <summary>
    ''' Copies an EpgTree into TreeNodes depth-first, following the order of Nodes.Keys. A child
    ''' with a non-null Tag gets the item icon, and otherwise the closed-folder icon. The TreeNode's
    ''' Tag receives the child's Item. The method then recurses into that child, and a child with no
    ''' nodes adds nothing beneath it.
    ''' </summary>
    Private Sub FillTreeviewFromNodeTree(ByRef nodeTree As EpgTree, ByRef parentNode As TreeNode)
        Dim imageIndex As Integer
        Dim key As String
        For index As Integer = 0 To nodeTree.Nodes.Keys.Count - 1
            key = nodeTree.Nodes.Keys.ElementAtOrDefault(index)
            If nodeTree.Nodes(key).Tag IsNot Nothing Then
                imageIndex = EPG_IMG_INDEX_ITEM
            Else
                imageIndex = EPG_IMG_INDEX_FOLDER_CLOSED
            End If
            Dim node As New TreeNode(nodeTree.Nodes(key).Title, imageIndex, imageIndex)
            node.Tag = nodeTree.Nodes(key).Item
            parentNode.Nodes.Add(node)
            FillTreeviewFromNodeTree(nodeTree.Nodes(key), node)
        Next
    End Sub

#End Region
End Class
