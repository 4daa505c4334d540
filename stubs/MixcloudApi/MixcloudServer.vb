' Stand-in for Mixcloud's web API and OAuth pages, which can't be reached from here. It serves on a
' loopback address what 002's MixcloudPublisher calls: /oauth/authorize issues a code and redirects
' to redirect_uri with it (no sign-in page), /oauth/access_token exchanges that code for a token,
' /me/ answers the account of a token it issued, and /upload/ checks a multipart upload and stores
' its files. It has one account.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Globalization
Imports Newtonsoft.Json

''' <summary>
''' One upload the server took: its text fields, and the stored file of each file part.
''' </summary>
Public Class ReceivedUpload
    Public ReadOnly Property Fields As New Dictionary(Of String, String)
    Public ReadOnly Property Files As New Dictionary(Of String, String)
End Class

Public Class MixcloudServer
    Implements IDisposable

    Private Shared ReadOnly ProOnlyFields As String() = {"unlisted", "publish_date", "disable_comments", "hide_stats"}
    Private Shared ReadOnly FieldPattern As New Regex("^(name|description|unlisted|publish_date|disable_comments|hide_stats|tags-[0-4]-tag|sections-(\d+)-(artist|song|chapter|start_time))$")

    Private ReadOnly _listener As New HttpListener
    Private ReadOnly _lock As New Object
    Private ReadOnly _codes As New Dictionary(Of String, String)
    Private ReadOnly _tokens As New HashSet(Of String)
    Private ReadOnly _uploads As New List(Of ReceivedUpload)

    ''' <param name="port">The port on 127.0.0.1.</param>
    ''' <param name="accountName">The account's name, which /me/ answers.</param>
    ''' <param name="isProAccount">Only a pro account may send unlisted, publish_date, disable_comments and hide_stats.</param>
    ''' <param name="storageFolder">Where the files of the uploads are stored.</param>
    Public Sub New(port As Integer, accountName As String, isProAccount As Boolean, storageFolder As String)
        ' The stub serves plain HTTP on one loopback address, while Mixcloud serves its API and
        ' its OAuth pages over HTTPS on their own hosts.
        BaseAddress = $"http://127.0.0.1:{port}/"
        Me.AccountName = accountName
        Me.IsProAccount = isProAccount
        Me.StorageFolder = storageFolder
        _listener.Prefixes.Add(BaseAddress)
    End Sub

    ''' <summary>
    ''' The API's base address; the OAuth pages are under its oauth/.
    ''' </summary>
    Public ReadOnly Property BaseAddress As String
    Public ReadOnly Property AccountName As String
    Public ReadOnly Property IsProAccount As Boolean
    Public ReadOnly Property StorageFolder As String

    Public ReadOnly Property Uploads As List(Of ReceivedUpload)
        Get
            SyncLock _lock
                Return _uploads.ToList()
            End SyncLock
        End Get
    End Property

    Public Sub Start()
        Directory.CreateDirectory(StorageFolder)
        _listener.Start()
        Dim serving As New Threading.Thread(AddressOf Serve) With {.IsBackground = True}
        serving.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _listener.Close()
    End Sub

    Private Sub Serve()
        Do
            Dim context As HttpListenerContext
            Try
                context = _listener.GetContext()
            Catch ex As Exception When Not _listener.IsListening
                Return
            End Try
            Answer(context)
        Loop
    End Sub

    Private Sub Answer(context As HttpListenerContext)
        Dim request = context.Request
        Dim response = context.Response
        Dim body As Object
        Try
            Dim path = request.Url.AbsolutePath
            Dim method = If(path = "/upload/", "POST", "GET")
            If request.HttpMethod <> method Then Throw New ApiException(405, "MethodNotAllowed", $"{path} takes {method}.")
            Select Case path
                Case "/oauth/authorize"
                    response.Redirect(Authorize(request.QueryString))
                    response.Close()
                    Return
                Case "/oauth/access_token"
                    body = New Dictionary(Of String, Object) From {{"access_token", ExchangeCode(request.QueryString)}}
                Case "/me/"
                    CheckToken(request.QueryString)
                    body = New Dictionary(Of String, Object) From {{"username", UserName}, {"name", AccountName}}
                Case "/upload/"
                    CheckToken(request.QueryString)
                    Dim name = TakeUpload(request)
                    body = New Dictionary(Of String, Object) From {
                        {"result", New Dictionary(Of String, Object) From {
                            {"success", True}, {"key", $"/{UserName}/{Slug(name)}/"}, {"message", $"Uploaded {name}"}}}}
                Case Else
                    Throw New ApiException(404, "NotFound", $"Nothing at {path}.")
            End Select
            response.StatusCode = 200
        Catch ex As ApiException
            response.StatusCode = ex.Status
            body = New Dictionary(Of String, Object) From {
                {"error", New Dictionary(Of String, Object) From {{"type", ex.Type}, {"message", ex.Message}}}}
        Catch ex As Exception
            response.StatusCode = 500
            body = New Dictionary(Of String, Object) From {
                {"error", New Dictionary(Of String, Object) From {{"type", "ServerError"}, {"message", ex.Message}}}}
        End Try
        Dim bytes = Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(body))
        response.ContentType = "application/json; charset=utf-8"
        response.ContentLength64 = bytes.Length
        response.OutputStream.Write(bytes, 0, bytes.Length)
        response.Close()
    End Sub

    Private ReadOnly Property UserName As String
        Get
            Return Slug(AccountName)
        End Get
    End Property

    Private Shared Function Slug(text As String) As String
        Return Regex.Replace(text.ToLowerInvariant(), "[^a-z0-9]+", "-").Trim("-"c)
    End Function

    Private Shared Function Required(query As Specialized.NameValueCollection, key As String) As String
        Dim value = query(key)
        If String.IsNullOrWhiteSpace(value) Then Throw New ApiException(400, "OAuthException", $"{key} is missing.")
        Return value
    End Function

    ''' <summary>
    ''' Issues a code for the client and answers where to redirect with it.
    ''' </summary>
    Private Function Authorize(query As Specialized.NameValueCollection) As String
        ' Here client_id only has to be present and not blank, and it is never matched against a
        ' registered application, unlike Mixcloud, which rejects an unknown client.
        Required(query, "client_id")
        Dim redirect = Required(query, "redirect_uri")
        Dim code = Guid.NewGuid().ToString("N")
        SyncLock _lock
            _codes(code) = redirect
        End SyncLock
        Return redirect & If(redirect.Contains("?"), "&", "?") & "code=" & code
    End Function

    ''' <summary>
    ''' A code issued for the same redirect_uri gives a new token, once.
    ''' </summary>
    Private Function ExchangeCode(query As Specialized.NameValueCollection) As String
        Required(query, "client_id")
        ' As at authorize, client_id and client_secret here only have to be non-blank, whereas
        ' Mixcloud checks them against the registered application before it gives a token.
        Required(query, "client_secret")
        Dim redirect = Required(query, "redirect_uri")
        Dim code = Required(query, "code")
        SyncLock _lock
            Dim issuedFor As String = Nothing
            If Not _codes.TryGetValue(code, issuedFor) OrElse issuedFor <> redirect Then
                Throw New ApiException(400, "OAuthException", "The code is not valid for this redirect_uri.")
            End If
            _codes.Remove(code)
            Dim token = Guid.NewGuid().ToString("N")
            _tokens.Add(token)
            Return token
        End SyncLock
    End Function

    Private Sub CheckToken(query As Specialized.NameValueCollection)
        SyncLock _lock
            If Not _tokens.Contains(If(query("access_token"), "")) Then
                Throw New ApiException(401, "OAuthException", "Invalid access token.")
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Checks the parts of a multipart upload, stores its files and records it. Answers its name.
    ''' </summary>
    Private Function TakeUpload(request As HttpListenerRequest) As String
        Dim boundary = Regex.Match(If(request.ContentType, ""), "^multipart/form-data;.*boundary=""?([^"";]+)""?", RegexOptions.IgnoreCase)
        If Not boundary.Success Then Throw New ApiException(400, "UploadError", "The upload must be multipart/form-data.")
        Dim body As Byte()
        Using buffer As New MemoryStream
            request.InputStream.CopyTo(buffer)
            body = buffer.ToArray()
        End Using

        Dim upload As New ReceivedUpload
        Dim fileParts As New Dictionary(Of String, MultipartPart)
        For Each part In MultipartPart.Read(body, boundary.Groups(1).Value)
            If upload.Fields.ContainsKey(part.Name) OrElse fileParts.ContainsKey(part.Name) Then
                Throw New ApiException(400, "UploadError", $"The part {part.Name} is sent twice.")
            End If
            If part.Name = "mp3" OrElse part.Name = "picture" Then
                If part.FileName Is Nothing OrElse part.Data.Length = 0 Then Throw New ApiException(400, "UploadError", $"The part {part.Name} must be a file.")
                fileParts(part.Name) = part
            ElseIf FieldPattern.IsMatch(part.Name) AndAlso part.FileName Is Nothing Then
                upload.Fields(part.Name) = Encoding.UTF8.GetString(part.Data)
            Else
                Throw New ApiException(400, "UploadError", $"Unknown part {part.Name}.")
            End If
        Next
        CheckFields(upload.Fields)
        If Not fileParts.ContainsKey("mp3") Then Throw New ApiException(400, "UploadError", "The mp3 part is missing.")

        SyncLock _lock
            Dim number = _uploads.Count + 1
            For Each part In fileParts.Values
                Dim stored = Path.Combine(StorageFolder, $"{number}-{Path.GetFileName(part.FileName)}")
                File.WriteAllBytes(stored, part.Data)
                upload.Files(part.Name) = stored
            Next
            _uploads.Add(upload)
        End SyncLock
        Return upload.Fields("name")
    End Function

    Private Sub CheckFields(fields As Dictionary(Of String, String))
        Dim name As String = Nothing
        If Not fields.TryGetValue("name", name) OrElse String.IsNullOrWhiteSpace(name) Then
            Throw New ApiException(400, "UploadError", "The name is missing.")
        End If
        For Each key In ProOnlyFields
            If fields.ContainsKey(key) AndAlso Not IsProAccount Then
                Throw New ApiException(403, "UploadError", $"{key} needs a pro account.")
            End If
        Next
        For Each key In {"unlisted", "disable_comments", "hide_stats"}
            If fields.ContainsKey(key) AndAlso fields(key) <> "0" AndAlso fields(key) <> "1" Then
                Throw New ApiException(400, "UploadError", $"{key} must be 0 or 1.")
            End If
        Next
        Dim publishDate As Date
        If fields.ContainsKey("publish_date") AndAlso
           Not (Date.TryParseExact(fields("publish_date"), "yyyy-MM-dd'T'HH:mm:ss'Z'", CultureInfo.InvariantCulture,
                                   DateTimeStyles.AssumeUniversal Or DateTimeStyles.AdjustToUniversal, publishDate) AndAlso
                publishDate > Date.UtcNow) Then
            Throw New ApiException(400, "UploadError", "publish_date must be a future UTC time as yyyy-MM-ddTHH:mm:ssZ.")
        End If
        If fields.Where(Function(f) f.Key Like "tags-*" AndAlso String.IsNullOrWhiteSpace(f.Value)).Any() Then
            Throw New ApiException(400, "UploadError", "A tag is empty.")
        End If

        ' Sections are numbered from 0 without gaps; each has a whole start_time in seconds and is a
        ' chapter or a song.
        Dim sections = fields.Keys.Select(Function(k) FieldPattern.Match(k).Groups(2)).Where(Function(g) g.Success).Select(Function(g) CInt(g.Value)).Distinct().OrderBy(Function(i) i).ToList()
        For i = 0 To sections.Count - 1
            Dim startTime As Integer
            If sections(i) <> i Then Throw New ApiException(400, "UploadError", $"Section {i} is missing.")
            If Not fields.ContainsKey($"sections-{i}-start_time") OrElse Not Integer.TryParse(fields($"sections-{i}-start_time"), NumberStyles.None, CultureInfo.InvariantCulture, startTime) Then
                Throw New ApiException(400, "UploadError", $"Section {i} needs a start_time in whole seconds.")
            End If
            If Not fields.ContainsKey($"sections-{i}-chapter") AndAlso Not fields.ContainsKey($"sections-{i}-song") Then
                Throw New ApiException(400, "UploadError", $"Section {i} needs a chapter or a song.")
            End If
        Next
    End Sub

    Private Class ApiException
        Inherits Exception

        Public Sub New(status As Integer, type As String, message As String)
            MyBase.New(message)
            Me.Status = status
            Me.Type = type
        End Sub

        Public ReadOnly Property Status As Integer
        Public ReadOnly Property Type As String
    End Class

End Class
