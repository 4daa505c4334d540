' Publishes recordings to Mixcloud. It lets the user edit an upload in a dialog, gets an OAuth
' access token through an embedded browser window, and posts the audio, picture and metadata as
' multipart form data. Every API request carries the access token held in the shared
' MixcloudSettings, so CheckIsAuthorisedAsync has to have stored a working token before
' PublishItemAsync can upload. The navigation handler writes that token, and a failed check clears
' it. PublishItemAsync validates and converts the audio, then builds the form with CreateFormData
' and sends it with UploadRequestAsync. Names and descriptions pass through
' QuickAndDirtyFormatDateTag, so date placeholders are filled in at upload time.
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Metrics
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports System.Threading.Tasks
Imports System.Diagnostics
Imports System.Windows
Imports Newtonsoft.Json
Imports System.Text.RegularExpressions

Namespace Publishing5.Mixcloud

    Public Class MixcloudPublisher
        Implements IPublisher

        ''' <summary>
        ''' Sent as redirect_uri both when opening the authorize page and when exchanging the code
        ''' for a token, so both requests carry the same value.
        ''' </summary>
        Private Const AUTH_REDIRECT_URL As String = "www.show-publisher.example"

        ''' <summary>
        ''' Sent as client_id on the authorize and access_token requests.
        ''' </summary>
        Private Const MIXCLOUD_BRAPP_OAUTH_KEY As String = "YOUR_MIXCLOUD_CLIENT_ID"
        Private Const MIXCLOUD_BRAPP_OAUTH_SECRET As String = "YOUR_MIXCLOUD_CLIENT_SECRET"

        ''' <summary>
        ''' Filter string for use in dialogs showing images.
        ''' </summary>
        Friend Const PICTURE_FILTER As String = "Supported image formats (*.bmp, *.jpg, *.jpeg, *.gif, *.png)|*.bmp;*.jpg;*.jpeg;*.gif;*.png"

        ''' <summary>
        ''' Filter string for use in dialogs showing audio files.
        ''' </summary>
        Friend Const AUDIO_FILTER As String = "Supported audio formats (*.wav, *.mp2, *.mp3, *.aac, *.m4a, *.mp4, *.ogg)|*.wav;*.mp2;*.mp3;*.aac;*.m4a;*.mp4;*.ogg"

        ''' <summary>
        ''' Shared between CheckIsAuthorisedAsync, which creates and shows it, and
        ''' AuthWindowNavigating, which closes it with a successful result once a token has been
        ''' obtained.
        ''' </summary>
        Private mAuthWindow As SocialAuthWindow

        ''' <summary>
        ''' Holds the AccessToken that every Mixcloud request appends to its query string.
        ''' </summary>
        Private _Settings As MixcloudSettings

        ''' <summary>
        ''' Receives the PublishItem timing and size event at the end of a successful publish.
        ''' </summary>
        Private _Metrics As New ObjectWatcher(Me)


        Public Sub New(settings As MixcloudSettings)
            _Settings = settings
        End Sub


        Private _CanEditSettings As Boolean = True

        Public Property CanEditSettings As Boolean Implements IPublisher.CanEditSettings
            Get
                Return _CanEditSettings
            End Get
            Set(value As Boolean)
                _CanEditSettings = value
            End Set
        End Property


        Private _SilentMode As Boolean

        Public Property SilentMode As Boolean Implements IPublisher.SilentMode
            Get
                Return _SilentMode
            End Get
            Set(value As Boolean)
                _SilentMode = value
            End Set
        End Property


        Public ReadOnly Property Settings As PublishSettingsBase Implements IPublisher.Settings
            Get
                Return _Settings
            End Get
        End Property


        Private _ParentElement As FrameworkElement

        Public Property ParentElement As FrameworkElement Implements IPublisher.ParentElement
            Get
                Return _ParentElement
            End Get
            Set(value As FrameworkElement)
                _ParentElement = value
            End Set
        End Property


        ''' <summary>
        ''' Rect.Empty is the default and means no explicit rectangle, so dialogs are centred over
        ''' ParentElement instead.
        ''' </summary>
        Private _ParentRect As Rect = Rect.Empty

        Public Property ParentRect As Rect Implements IPublisher.ParentRect
            Get
                Return _ParentRect
            End Get
            Set(value As Rect)
                _ParentRect = value
            End Set
        End Property


        Private _Progress As ProgressClass

        Public Property Progress As ProgressClass Implements IPublisher.Progress
            Get
                Return _Progress
            End Get
            Set(value As ProgressClass)
                _Progress = value
            End Set
        End Property


        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Public Function EditItem(ByRef item As IPublishable) As Boolean Implements IPublisher.EditItem
            ' Because item is ByRef, a Nothing argument is replaced with a new MixcloudUpload and
            ' the caller receives it back.
            ___BRDebug.EnterMethod2()

            If item Is Nothing Then
                item = New MixcloudUpload
            End If

            item.ParentElement = ParentElement

            Try
                Dim dialog As New MixcloudUploadWindow(Me)
                dialog.ViewModel = New MixcloudUploadViewModel(item)

                ' An explicit ParentRect takes precedence over the parent element for positioning
                ' the dialog.
                If ParentRect.Equals(Rect.Empty) Then
                    HelperWpf.CenterOverElement(dialog, ParentElement)
                Else
                    HelperWpf.CenterOverRect(dialog, ParentRect.X, ParentRect.Y, ParentRect.Width, ParentRect.Height)
                End If

                ' The result comes from the dialog's Nullable result. If anything in the Try
                ' throws, the exception is only logged and the function returns the Boolean
                ' default, False.
                EditItem = dialog.ShowDialog().Value
                dialog = Nothing

            Catch ex As Exception
                ___BRDebug.AppendException(___BRDebug.DebugMode, ex)
            Finally
                ___BRDebug.ExitMethod2()
            End Try

        End Function


        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Private Function CreateFormData(item As MixcloudUpload) As MultipartFormDataContent
            ' Builds the multipart body that Mixcloud's upload endpoint reads. Each field is added
            ' only when it has data, and any failure is logged and rethrown.
            ___BRDebug.EnterMethod2()

            Dim formData As New MultipartFormDataContent

            Try

                ' The name is run through the date-tag formatter once, and the result serves both
                ' as the posted name and as the label for the progress captions.
                Dim progressName = QuickAndDirtyFormatDateTag(item.Name)

                ' A blank or whitespace name is posted as "Untitled".
                formData.Add(New StringContent(If(String.IsNullOrWhiteSpace(item.Name), "Untitled", progressName)), "name")

                If CheckFileExists(item.AudioFileToUpload) Then
                    ' The audio part is always named "mp3" whatever the file's format. It is added
                    ' only when CheckFileExists accepts the path. ProgressStreamContent reports
                    ' bytes sent through Progress under the given caption.
                    formData.Add(New ProgressStreamContent(item.AudioFileToUpload, Progress, progressName & " (audio)"), "mp3", "mp3")
                End If

                If CheckFileExists(item.PictureFilename) Then
                    ' The picture part keeps the file's own name, for example "cover.png", without
                    ' its directory.
                    formData.Add(New ProgressStreamContent(item.PictureFilename, Progress, progressName & " (picture)"), "picture", New FileInfo(item.PictureFilename).Name)
                End If

                If Not String.IsNullOrWhiteSpace(item.Description) Then
                    Dim formattedDescription = QuickAndDirtyFormatDateTag(item.Description)

                    formData.Add(New StringContent(formattedDescription), "description")
                End If

                ' Mixcloud has 5 slots for different tags and we can't have the same tag twice so we should probably validate that.
                Dim tags = item.Tags.Distinct.ToList

                ' Distinct drops repeated tags before the five slots are filled. A blank tag
                ' leaves its slot unused rather than shifting later tags down. For example,
                ' ["rock", "rock", "", "jazz"] becomes ["rock", "", "jazz"], which posts
                ' tags-0-tag=rock and tags-2-tag=jazz.
                For i = 0 To 4
                    If tags.Count > i AndAlso Not String.IsNullOrWhiteSpace(tags(i)) Then
                        formData.Add(New StringContent(tags(i)), $"tags-{i}-tag")
                    End If
                Next

                ' Only set public, disable_comments and hide_stats if a pro account.
                If item.IsProAccount Then

                    ' Only scheduled and unlisted uploads add a field; Immediately relies on the
                    ' server's default.
                    Select Case item.PublishTimeType
                        Case PublishTimeEnum.KeepUnlisted
                            formData.Add(New StringContent("1"), "unlisted")

                        Case PublishTimeEnum.Scheduled
                            ' The date given must be in UTC; the mixcloud servers will 
                            ' take care of translating that back to the local time zone.
                            '
                            formData.Add(New StringContent(item.PublishDate.Value.ToUniversalTime.ToString("yyyy-MM-ddTHH:mm:ssZ")), "publish_date")

                        Case PublishTimeEnum.Immediately
                            ' do nothing.

                    End Select


                    If item.DisableComments Then
                        formData.Add(New StringContent("1"), "disable_comments")
                    End If

                    If item.HideStats Then
                        formData.Add(New StringContent("1"), "hide_stats")
                    End If

                End If

                ' Section fields are numbered from zero in the order of item.Sections, and the
                ' number is shared by all fields of the same section.
                Dim sectionOrdinal = 0

                For Each section In item.Sections
                    If Not String.IsNullOrWhiteSpace(section.ArtistName) Then
                        formData.Add(New StringContent(section.ArtistName), $"sections-{sectionOrdinal}-artist")
                    End If

                    If Not String.IsNullOrWhiteSpace(section.TrackTitle) Then
                        formData.Add(New StringContent(section.TrackTitle), $"sections-{sectionOrdinal}-song")
                    End If

                    If Not String.IsNullOrWhiteSpace(section.ChapterName) Then
                        formData.Add(New StringContent(section.ChapterName), $"sections-{sectionOrdinal}-chapter")
                    End If

                    ' start_time is mandatory
                    formData.Add(New StringContent(CStr(Math.Floor(section.StartTime.TotalSeconds))), $"sections-{sectionOrdinal}-start_time")

                    sectionOrdinal += 1
                Next

            Catch ex As Exception
                ___BRDebug.AppendException(___BRDebug.DebugMode, ex)
                Throw

            Finally
                ___BRDebug.ExitMethod2()
            End Try

            Return formData
        End Function

        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Public Function QuickAndDirtyFormatDateTag(str As String) As String
            ' Replaces each <OCP_...> tag, matched case-insensitively, by copying the text between
            ' matches and substituting each tag in turn. Input with no tags is returned unchanged.
            Dim result As String = ""

            Dim regex As New Regex("(?i)[<][O][C][P][_]([^>]*)[>]")
            Dim shortDatePattern = Globalization.CultureInfo.CurrentUICulture.DateTimeFormat.ShortDatePattern
            Dim matches As MatchCollection = regex.Matches(str)
            Dim numMatches As Integer = matches.Count

            If numMatches Then
                ' startIndex is 1-based because Mid is used, while Match.Index is 0-based, which
                ' is why 1 is added in the offsets below.
                Dim startIndex As Integer = 1
                For ix As Integer = 0 To numMatches - 1
                    Dim str2 As String = matches(ix).Value

                    ' Copies the text from the end of the previous match up to this match. With
                    ' "Show <OCP_CURRENTDATE:yyyy> live", the match is at index 5, so Mid(str, 1,
                    ' 5) yields "Show ".
                    result &= Mid(str, startIndex, matches(ix).Index - startIndex + 1)

                    If str2.ToUpper.StartsWith("<OCP_CURRENTDATE") Then
                        If str2.IndexOf(":") >= 0 Then

                            ' The closing ">" is removed before splitting.
                            ' "<OCP_CURRENTDATE:yyyy>" becomes ["<OCP_CURRENTDATE", "yyyy"], which
                            ' gives the current year. A format that contains its own colon, such
                            ' as "HH:mm", splits into three parts and falls back to the short date
                            ' pattern.
                            Dim v = Split(str2.Substring(0, str2.Length - 1), ":")

                            If v.GetUpperBound(0) = 1 Then
                                Try
                                    ' A format string that .NET rejects leaves the tag text in
                                    ' place instead of failing the whole string.
                                    result &= Now.ToString(v(1))
                                Catch ex As Exception
                                    result &= str2
                                End Try
                            Else
                                ' Uses the current UI culture's short date pattern, read once
                                ' before the loop.
                                result &= Now.ToString(shortDatePattern)
                            End If
                        Else
                            result &= Now.ToString(shortDatePattern)
                        End If
                    Else
                        ' Tags other than OCP_CURRENTDATE are kept verbatim.
                        result &= str2
                    End If

                    ' Moves past this match. In the example, 5 + 22 + 1 = 28, the first character
                    ' after ">".
                    startIndex = matches(ix).Index + matches(ix).Length + 1
                Next

                ' Appends everything after the last match. In the example, this is " live".
                result &= Mid(str, matches(numMatches - 1).Index + matches(numMatches - 1).Length + 1)
            Else
                result = str
            End If

            Return result
        End Function


        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Private Async Sub AuthWindowNavigating(sender As Object, e As CefSharp.FrameLoadStartEventArgs)
            ___BRDebug.EnterMethod2()

            ' Reacts only to the redirect that carries the authorization code. The access_token
            ' URL is excluded so that the token exchange itself is not handled as a new code.
            If e.Url Like "*code=*" AndAlso Not e.Url Like "*/access_token?*" Then

                ' Takes everything after the first "code=" as the code, up to the end of the URL.
                Dim code = e.Url.Substring(e.Url.IndexOf("code=") + "code=".Length)

                ' Exchanges the code for a token. The client id, secret and the same redirect_uri
                ' are sent in the query string.
                Dim request As HttpWebRequest = WebRequest.Create($"{My.Settings.MixcloudOAuthAddress}access_token?client_id={MIXCLOUD_BRAPP_OAUTH_KEY}&redirect_uri={AUTH_REDIRECT_URL}&client_secret={MIXCLOUD_BRAPP_OAUTH_SECRET}&code={code}")
                Using response As HttpWebResponse = Await request.GetResponseAsync()
                    Using dataStream As IO.Stream = response.GetResponseStream()
                        ' The response is read into a 1025-byte buffer until the body ends, as it may
                        ' come in several packets. Unused zero bytes are stripped before the JSON is
                        ' parsed.
                        Dim bytes As Byte() = New Byte(1024) {}
                        Dim count As Integer = 0
                        Dim read As Integer
                        Do
                            read = dataStream.Read(bytes, count, bytes.Length - count)
                            count += read
                        Loop While read > 0 AndAlso count < bytes.Length

                        ' The JSON is read late-bound as an Object, so the indexer used below is
                        ' resolved at run time.
                        Dim result As Object = JsonConvert.DeserializeObject(Encoding.Default.GetString(bytes, 0, bytes.Length).Replace(Chr(0), "").Trim)

                        ' Stores the token in the shared settings, where all later API calls read
                        ' it.
                        _Settings.AccessToken = result.Item("access_token")

                        ' Setting DialogResult on the window's own thread closes the modal window,
                        ' so ShowDialog in CheckIsAuthorisedAsync returns True.
                        mAuthWindow.Dispatcher.Invoke(Sub() mAuthWindow.DialogResult = True)
                    End Using
                End Using
            End If

            ___BRDebug.ExitMethod2()

        End Sub

        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Public Async Function PublishItemAsync(item As IPublishable) As Task(Of Boolean) Implements IPublisher.PublishItemAsync
            ' Runs the full publish: validate, convert, build the form, upload, then record
            ' metrics. Any failure is logged and rethrown, and the Finally block always releases
            ' the form data and the upload's conversion output.
            ___BRDebug.EnterMethod2()

            Dim formData As MultipartFormDataContent = Nothing
            Dim metricsEvent As New Dictionary(Of String, Double)
            Dim upload As MixcloudUpload = Nothing

            ' One stopwatch times both phases. convertDuration is read after conversion, and
            ' totalPublishDuration after the upload, so the total includes the conversion.
            Dim convertTimer As New Stopwatch()
            convertTimer.Start()

            Try
                upload = TryCast(item, MixcloudUpload)

                If upload Is Nothing Then
                    ' A Nothing item or one of another type fails here, before any progress or
                    ' conversion work.
                    Throw New Exception("item is null or of the wrong type for this Publisher.")
                End If

                If Progress IsNot Nothing Then
                    Progress.CurrentActionCaption = "Preparing Upload..."
                    Progress.CurrentActionProgress = 0
                End If

                ___BRDebug.Append("Validating item")
                upload.Validate()

                ___BRDebug.Append("Validating Audio File")
                ' SilentMode is passed through, so validation and conversion can avoid interacting
                ' with the user when it is set.
                upload.ValidateAudioFile(SilentMode)

                Await upload.ConvertAudioFileAsync(Progress, SilentMode)

                ' The length is taken from AudioFileToUpload after conversion, so it measures the
                ' file that is actually sent.
                metricsEvent.Item("fileLength") = CDbl(GetFileLength(upload.AudioFileToUpload))
                metricsEvent.Item("convertDuration") = CDbl(convertTimer.ElapsedMilliseconds)

                Try
                    ' item is passed where a MixcloudUpload is expected and is narrowed
                    ' implicitly. Failures are wrapped so the message names this step, with the
                    ' cause kept as the inner exception.
                    formData = CreateFormData(item)

                Catch ex As Exception
                    Throw New Exception("creating the data to send to Mixcloud", ex)
                End Try

                If Progress IsNot Nothing Then
                    Progress.CurrentActionCaption = "Uploading..."
                    Progress.CurrentActionProgress = 0
                End If

                ' If the upload fails, the metrics event is never tracked and progress is never
                ' set to 100.
                Await UploadRequestAsync(formData)

                convertTimer.Stop()
                metricsEvent.Item("totalPublishDuration") = CDbl(convertTimer.ElapsedMilliseconds)
                _Metrics.TrackEvent("PublishItem", Nothing, metricsEvent)

                If Progress IsNot Nothing Then
                    Progress.CurrentActionProgress = 100
                End If

                Return True

            Catch ex As Exception
                ___BRDebug.AppendException(___BRDebug.DebugMode, ex)

                Throw

            Finally
                If formData IsNot Nothing Then
                    formData.Dispose()
                End If

                ' Deletes the temp MP3 made by the conversion.
                If upload IsNot Nothing Then upload.Close()

                ___BRDebug.ExitMethod2()
            End Try

        End Function

        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Private Async Function UploadRequestAsync(formData As MultipartFormDataContent) As Task
            ' Posts the form to the upload endpoint with the token in the query string. Any
            ' failure is turned into an exception whose message includes the server's response
            ' body when one was received.
            ___BRDebug.EnterMethod2()

            ' Declared outside the Try so the Catch block can tell whether the server answered and
            ' can include its body.
            Dim result As HttpResponseMessage = Nothing
            Dim resultBody As String = ""

            Try
                Dim uri As New Uri(My.Settings.MixcloudApiAddress & "upload/?access_token=" & _Settings.AccessToken)

                Dim request As New HttpRequestMessage(HttpMethod.Post, uri)
                Using request
                    ' Chunked transfer lets the body stream without a precomputed Content-Length.
                    request.Headers.TransferEncodingChunked = True
                    request.Content = formData

                    Using client As New HttpClient()
                        ' The one-hour timeout allows large audio files to finish uploading before
                        ' HttpClient cancels the request.
                        client.Timeout = TimeSpan.FromHours(1)

                        result = Await client.SendAsync(request, HttpCompletionOption.ResponseContentRead)

                        ' The body is read before EnsureSuccessStatusCode so that an error
                        ' response's text is available in the Catch block.
                        resultBody = Await result.Content.ReadAsStringAsync
                        result.EnsureSuccessStatusCode()
                    End Using
                End Using

            Catch ex As Exception
                If result IsNot Nothing Then
                    ___BRDebug.Append("RESPONSE: " & resultBody)

                    If result.Headers.Contains("Retry-After") Then
                        Dim v = $"Rate Limit Exceeded: retry in {result.Headers.RetryAfter.Delta.ToString}."
                    End If

                    ' The server's body becomes the user-facing message, and the original
                    ' HttpRequestException is kept as the inner exception.
                    Throw New Exception($"Failed to publish to Mixcloud:{Environment.NewLine}{Environment.NewLine}{resultBody}", ex)

                Else
                    ___BRDebug.AppendException(___BRDebug.DebugMode, ex)
                    ' With no response, for example on a connection failure or timeout, only the
                    ' exception's message is reported.
                    Throw New Exception($"Failed to publish to Mixcloud:{Environment.NewLine}{Environment.NewLine}{ex.Message}")

                End If

            Finally
                If result IsNot Nothing Then
                    result.Dispose()
                End If

                ___BRDebug.ExitMethod2()
            End Try

        End Function

        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Public Async Function CheckIsAuthorisedAsync(silent As Boolean) As Task(Of Boolean) Implements IPublisher.CheckIsAuthorisedAsync
            ' Returns True if the stored token already works. Otherwise it runs the interactive
            ' OAuth flow. Any exception, including cancellation, clears the stored token and
            ' yields the Boolean default, False.
            ___BRDebug.EnterMethod2()

            Try
                '
                ' Fetch the user's information using the new API; if it fails we have to re-authorise.
                '
                Dim uri As New Uri(My.Settings.MixcloudApiAddress & "me/?access_token=" & _Settings.AccessToken)
                Dim request As New HttpRequestMessage(HttpMethod.Get, uri)
                Using request
                    Using client As New HttpClient()
                        Using result As HttpResponseMessage = Await client.SendAsync(request, HttpCompletionOption.ResponseContentRead)
                            If result.IsSuccessStatusCode Then
                                ' Any success status on the me/ endpoint counts as a valid token.
                                ' Other statuses fall through to re-authorisation.
                                Return True
                            End If
                        End Using
                    End Using
                End Using

                ' Interactive authorisation is gated by the SilentMode property. The exception
                ' thrown here is caught below, so the caller sees False.
                If SilentMode Then
                    Throw New InvalidOperationException("Mixcloud authorisation cannot be performed if SilentMode is set.")
                End If


                mAuthWindow = New SocialAuthWindow

                If Not ParentRect.Equals(Rect.Empty) Then
                    HelperWpf.CenterOverRect(mAuthWindow, ParentRect.X, ParentRect.Y, ParentRect.Width, ParentRect.Height)
                Else

                    ' When no rectangle is given, the owner is the parent element itself if it is
                    ' a Window, or otherwise the window that contains it.
                    Dim dialogOwner As Window = TryCast(ParentElement, Window)

                    If dialogOwner Is Nothing AndAlso ParentElement IsNot Nothing Then
                        dialogOwner = Window.GetWindow(ParentElement)
                    End If

                    If dialogOwner IsNot Nothing Then
                        mAuthWindow.Owner = dialogOwner
                        HelperWpf.CenterOverElement(mAuthWindow, dialogOwner)
                    End If

                End If

                mAuthWindow.ViewModel = New SocialAuthWindowViewModel(New SocialAuth)

                ' The handler is attached before navigation starts, so the redirect carrying the
                ' code cannot be missed.
                AddHandler mAuthWindow.Navigating, AddressOf AuthWindowNavigating

                Dim authCodeUrl = $"{My.Settings.MixcloudOAuthAddress}authorize?client_id={MIXCLOUD_BRAPP_OAUTH_KEY}&redirect_uri={AUTH_REDIRECT_URL}"
                mAuthWindow.Navigate(New Uri(authCodeUrl))

                ' ShowDialog returns True only after AuthWindowNavigating has stored a token and
                ' set DialogResult. Closing the window otherwise makes this throw.
                If Not mAuthWindow.ShowDialog Then
                    Throw New InvalidOperationException("The authorisation failed or was cancelled by the user.")
                End If

                Return True

            Catch ex As Exception
                ___BRDebug.AppendException(___BRDebug.DebugMode, ex)

                If _Settings IsNot Nothing Then
                    ' Clearing the token makes the next check fail straight away and re-run
                    ' authorisation.
                    _Settings.AccessToken = ""
                End If

            Finally
                ___BRDebug.ExitMethod2()
            End Try

        End Function

        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Public Async Function GetAccountNameFromTokenAsync() As Task(Of String)
            ' Reads the account name from the me/ endpoint using the stored token. An error status
            ' raises an exception carrying the server's error.message, and every failure is logged
            ' and rethrown.
            ___BRDebug.EnterMethod2()

            Dim result As HttpResponseMessage
            Dim accountName As String = ""

            Try
                Dim uri As New Uri(My.Settings.MixcloudApiAddress & "me/?access_token=" & _Settings.AccessToken)
                Dim request As New HttpRequestMessage(HttpMethod.Get, uri)

                Using request
                    Using client As New HttpClient()
                        result = Await client.SendAsync(request, HttpCompletionOption.ResponseContentRead)
                        Using result
                            Dim resultBody As String = Await result.Content.ReadAsStringAsync
                            Dim response As Object

                            ' The body is parsed before the status is checked, because error
                            ' responses also carry JSON that supplies the exception message.
                            response = JsonConvert.DeserializeObject(resultBody)

                            If result.IsSuccessStatusCode Then
                                accountName = response.item("name")

                            Else
                                Throw New Exception(response.item("error").item("message"))

                            End If
                        End Using
                    End Using
                End Using

            Catch ex As Exception
                ___BRDebug.AppendException2(ex)
                Throw

            Finally
                ___BRDebug.ExitMethod2()
            End Try

            Return accountName
        End Function

    End Class

End Namespace
