Imports GaldeLio.Common5


Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Net.Mail
Imports System.Text
Imports System.Net.Mime
Imports System.Threading.Tasks
''' <summary>
''' Builds an HTML alert email for one logger and sends it over SMTP, with recipients, server
''' details and the stored password read from the application settings on each send. SendEmail and
''' SendEmailAsync both run InternalSendEmail, which first asks IsTimeToSendEmail whether throttling
''' allows a send, then checks the SMTP server and an optional enabled setting. It then gathers
''' recipients and server settings, picks a body template and priority by EmailType, fills the
''' template's placeholders, attaches any image and sends. After a successful send, UpdateLastSent
''' stores the time that the next throttle check reads. Callers set LogId, EmailType, the setting
''' names and the content properties before calling, and one instance keeps the SMTP fields from its
''' most recent send.
''' </summary>
Public Class Email
    ''' <summary>
    ''' No member has the value 10, so that value falls into the Case Else of InternalSendEmail and
    ''' fails with "Unknown email type".
    ''' </summary>
    Public Enum EmailTypeEnum
        ' These must match the entries in the EmailType table
        RecorderTerminated = 1
        ServiceShutdown = 2
        LogDeleteComplete = 3
        DiskSpaceWarning = 4
        SilenceDetected = 5
        RecorderInitialisationFailure = 6
        LicenseExpiry = 7
        LogProcessorErrors = 8
        LateDABUpdate = 9
        ShortFile = 11
        Generic = 12
        LogsStoppedLowDiskSpace = 13
        SilenceEnded = 14
        LateEpgUpdate = 15
    End Enum

    ' Database connection
    Public Property ConnectionStr As String = ""
    ''' <summary>
    ''' Cleared only after the throttle, SMTP-server and enabled checks pass, so a send stopped by
    ''' those checks leaves the message from the previous attempt in place.
    ''' </summary>
    Public Property LastError As String = ""

    ' Logger details
    Public Property LogId As Integer
    Public Property LogName As String = ""

    ' Email details
    Public Property EmailType As EmailTypeEnum
    Public Property Subject As String = ""
    Public Property EmailBody As String = ""
    ''' <summary>
    ''' When True, the addresses in settings Application.EmailAlertAddress.1 to .5 are added, each
    ''' with its matching EmailAlertName.
    ''' </summary>
    Public Property SendToAdminList As Boolean = True
    ''' <summary>
    ''' Each entry is added with an empty display name, and a Nothing or empty list adds no one.
    ''' </summary>
    Public Property AdditionalRecipients As List(Of String)
    ''' <summary>
    ''' Attached as a PNG with content ID embeddedImage, and explanatory text for it is written into
    ''' the body only for SilenceDetected and SilenceEnded.
    ''' </summary>
    Public Property EmbeddedImage As Image = Nothing

    ' Email sending details
    Public Property UseCredentials As Boolean = False
    Public Property Username As String
    Public Property Password As String
    Public Property UseSSL As Boolean = False
    Public Property Port As Integer
    Private Property SMTPServer As String = ""
    Private Property FromAddress As String = ""

    ' Deprecated
    Private Property Recipients As List(Of String)

    ' Throttling
    Public Property DefaultFrequency As Integer = 240
    ''' <summary>
    ''' When empty, the enabled check is skipped and the email is always allowed past it.
    ''' </summary>
    Public Property EnabledSettingName As String = ""
    Public Property FrequencySettingName As String = ""
    ''' <summary>
    ''' When empty, throttling is treated as off even if UseThrottling is True.
    ''' </summary>
    Public Property ThrottleSettingName As String = ""
    ''' <summary>
    ''' False skips throttling entirely. Both this and the database setting named by
    ''' ThrottleSettingName must be true for the send frequency to apply.
    ''' </summary>
    Public Property UseThrottling As Boolean = False
    ''' <summary>
    ''' Per-log setting that holds the last successful send time for this kind of email.
    ''' </summary>
    Public Property LastSentSettingName As String = ""

    ''' <summary>
    ''' Whatever catalog the given connection string names, the initial catalog is replaced by the
    ''' fixed logging database.
    ''' </summary>
    Public Sub New(ByRef ConnStr As String)
        Dim sb As New Data.SqlClient.SqlConnectionStringBuilder(ConnStr)
        sb.InitialCatalog = "MyriadLogging"
        Me.ConnectionStr = sb.ToString
    End Sub

    ''' <summary>
    ''' The time is stored with Date.ToString, the current-culture text that IsTimeToSendEmail reads
    ''' back with Date.TryParse, and it is keyed by LogId.
    ''' </summary>
    Private Sub UpdateLastSent(ByRef SettingName As String, lastSent As Date)
        Dim Db As New SQLDatabase(ConnectionStr)

        Db.SetLogInfoSetting(LogId, SettingName, lastSent.ToString)

    End Sub

    ''' <summary>
    ''' Returns True when throttling is off. With throttling on, it returns True only if no readable
    ''' last-sent time exists or Frequency minutes have passed since it. A missing SMTP server
    ''' returns False, and any exception leaves the result False, so a database failure stops the
    ''' email.
    ''' </summary>
    Private Function IsTimeToSendEmail() As Boolean
        EnterMethod()

        If UseThrottling = False Then
            ExitMethod("UseThrottling is not set")
            Return True
        End If

        Dim SendEmail As Boolean = False
        Dim Frequency As Double = DefaultFrequency

        Dim CurrentTime As Date = Date.Now
        Dim LastSent As Date = Date.MinValue
        Dim Db As New SQLDatabase(ConnectionStr)

        Try
            Using cn = New Data.SqlClient.SqlConnection(ConnectionStr)
                cn.Open()

                ' Return inside Using still closes the connection.
                If String.IsNullOrWhiteSpace(ReadSettingFromDatabase(cn, "Application.SMTPServer", "", False)) Then
                    Append("SMTP Server is not set", DebugMode.Normal, DebugIndent.None)
                    Return False
                End If

                Dim UseThrottle As Boolean = False
                If Not String.IsNullOrWhiteSpace(ThrottleSettingName) Then
                    UseThrottle = ReadSettingFromDatabase(Of Boolean)(cn, ThrottleSettingName, True, False)
                End If

                If UseThrottle Then
                    If UseThrottling = True Then
                        Frequency = Val(ReadSettingFromDatabase(Of Double)(cn, FrequencySettingName, Frequency, False))

                        Dim LastSentStr As Object = Db.GetLogInfoSetting(cn, LogId, LastSentSettingName, LastSent)

                        ' An empty or unparsable stored value counts as never sent, so the email
                        ' goes.
                        If Date.TryParse(CStr(LastSentStr), LastSent) Then
                            ' Example: with Frequency 240 and a last send at 10:00, a call at
                            ' 13:59 returns False and one at 14:00 or later returns True.
                            If LastSent.AddMinutes(Frequency) <= CurrentTime Then
                                SendEmail = True
                            End If
                        Else
                            ' No last-sent time - 1st time email has been used (probably on upgrade when we log properly)
                            SendEmail = True
                        End If
                    End If
                Else
                    ' Throttling not in use
                    SendEmail = True
                End If
            End Using

        Catch ex As Exception
            AppendException(DebugMode.Normal, ex)
        End Try

        ExitMethod("It is " + If(SendEmail, "time", "not time") + " to send the email")
        Return SendEmail

    End Function

    ''' <summary>
    ''' Exceptions from the send are logged and turned into False. LastError holds the reason for
    ''' most failures.
    ''' </summary>
    Public Function SendEmail() As Boolean
        EnterMethod(DebugMode.Normal)
        Dim RetVal As Boolean = False
        Try
            RetVal = InternalSendEmail()
        Catch ex As Exception
            AppendException(DebugMode.Normal, ex)
        End Try
        ExitMethod(DebugMode.Normal)
        Return RetVal
    End Function

    ''' <summary>
    ''' Returns True only after SmtpClient.Send completes. Every earlier stop returns False without
    ''' sending anything.
    ''' </summary>
    Private Function InternalSendEmail() As Boolean
        EnterMethod(DebugMode.Normal)
        Dim RetVal As Boolean = False
        If Not IsTimeToSendEmail() Then
            ExitMethod()
            Return False
        End If

        Using cn = New Data.SqlClient.SqlConnection(ConnectionStr)
            cn.Open()
            ' Needed even after IsTimeToSendEmail, because that method returns True before
            ' checking the server when UseThrottling is False.
            If String.IsNullOrWhiteSpace(ReadSettingFromDatabase(cn, "Application.SMTPServer", "", False)) Then
                Append("SMTP Server is not set, not sending email", DebugMode.Normal, DebugIndent.None)
                Return False
            End If

            If Not String.IsNullOrWhiteSpace(EnabledSettingName) Then
                ' Val reads the leading number, so "0" disables the email, the default "-1" or "1"
                ' keeps it on, and text that does not start with a number also reads as 0.
                If Val(ReadSettingFromDatabase(cn, EnabledSettingName, "-1", False)) = 0 Then
                    Append("Email setting " + EnabledSettingName + " is set to FALSE, not sending email", DebugMode.Normal, DebugIndent.None)
                    Return False
                End If
            End If
        End Using

        Dim Db As New SQLDatabase(ConnectionStr)

        Dim ImageMemoryStream As System.IO.MemoryStream = Nothing
        Dim htmlView As AlternateView = Nothing
        Dim image As LinkedResource = Nothing
        LastError = ""

        Try
            ' Pairs of address and display name.
            Dim AdminList = New List(Of Tuple(Of String, String))
            Dim Settings As Dictionary(Of String, String) = Db.GetAppSettings()

            If SendToAdminList Then
                ' Empty slots are skipped, so filling only slots 1 and 3 gives two recipients.
                For Index As Integer = 1 To 5
                    Dim Email As String = CStr(Db.GetDictionarySetting(Settings, "Application.EmailAlertAddress." & Index.ToString(), ""))
                    If Not String.IsNullOrWhiteSpace(Email) Then
                        Dim Name As String = CStr(Db.GetDictionarySetting(Settings, "Application.EmailAlertName." & Index.ToString(), ""))
                        AdminList.Add(New Tuple(Of String, String)(Email, Name))
                    End If
                Next
            End If

            If AdditionalRecipients IsNot Nothing AndAlso AdditionalRecipients.Count >= 1 Then
                ' Duplicates of admin addresses are not removed.
                AdminList.AddRange(AdditionalRecipients.Select(Function(e) New Tuple(Of String, String)(e, "")))
            End If

            ' The count is checked before addresses are parsed, so entries dropped later as
            ' unparsable are still counted here.
            If AdminList.Count = 0 Then
                LastError = "No Email alert recipient addresses specified."
                Append(LastError, DebugMode.Normal, DebugIndent.None)
                Return False
            End If


            FromAddress = CStr(Db.GetDictionarySetting(Settings, "Application.FromEmailAddress", ""))
            If String.IsNullOrWhiteSpace(FromAddress) Then
                LastError = "No from Address specified."
                Append(LastError, DebugMode.Normal, DebugIndent.None)
                Return False
            End If

            SMTPServer = CStr(Db.GetDictionarySetting(Settings, "Application.SMTPServer", ""))
            ' Val of a non-numeric setting gives 0. The result is passed through ToRange with
            ' bounds 0 and 65535 before the integer conversion.
            Port = CInt(ToRange(Val(Db.GetDictionarySetting(Settings, "Application.EmailPort", "25")), 0, 65535))
            UseSSL = (Val(Db.GetDictionarySetting(Settings, "Application.EnableSSLEmail", "0")) <> 0)
            Username = CStr(Db.GetDictionarySetting(Settings, "Application.EmailUsername", ""))
            ' The stored password is held encrypted and decrypted with CryptoAES before use.
            Password = CryptoAES.Decrypt(CStr(Db.GetDictionarySetting(Settings, "Application.EmailPassword", "")), "CRYPTO_PASSPHRASE_PLACEHOLDER", "CRYPTO_SALT_PLACEHOLDER", "CRYPTO_IV_PLACEHOLDER")
            ' The default "" reads as 0 through Val, so credentials are off unless the setting is
            ' non-zero.
            UseCredentials = (Val(Db.GetDictionarySetting(Settings, "Application.UseEmailCredentials", "")) <> 0)

            Dim MessageBody As String = ""
            Dim Priority As MailPriority = MailPriority.Normal
            ' Subject is replaced only for LogDeleteComplete and Generic, while every other type
            ' keeps the caller's Subject. The types that set MailPriority.High are sent as high
            ' priority, and the rest as normal.
            Select Case EmailType
                Case EmailTypeEnum.RecorderTerminated
                    MessageBody = My.Resources.EmailResources.RecorderTerminatedEmail.ToString()

                Case EmailTypeEnum.ServiceShutdown
                    MessageBody = My.Resources.EmailResources.ServiceShutdownEmail.ToString()

                Case EmailTypeEnum.LogDeleteComplete
                    MessageBody = My.Resources.EmailResources.LogDeletionCompleteEmail.ToString()
                    Subject = "Log Deletion Complete"

                Case EmailTypeEnum.DiskSpaceWarning
                    MessageBody = My.Resources.EmailResources.DiskSpaceEmail.ToString()
                    Priority = MailPriority.High

                Case EmailTypeEnum.SilenceDetected
                    MessageBody = My.Resources.EmailResources.SilenceStartedEmail.ToString()
                    Priority = MailPriority.High

                Case EmailTypeEnum.RecorderInitialisationFailure
                    MessageBody = My.Resources.EmailResources.RecorderInitialisationFailureEmail.ToString()

                Case EmailTypeEnum.LogProcessorErrors
                    MessageBody = My.Resources.EmailResources.LogProcessorErrors.ToString()

                Case EmailTypeEnum.LateDABUpdate
                    MessageBody = My.Resources.EmailResources.LateDABUpdateEmail.ToString()
                    Priority = MailPriority.High

                Case EmailTypeEnum.ShortFile
                    MessageBody = My.Resources.EmailResources.ShortFileEmail.ToString()
                    Priority = MailPriority.High

                Case EmailTypeEnum.LogsStoppedLowDiskSpace
                    MessageBody = My.Resources.EmailResources.LogStoppedLowDiskSpaceEmail.ToString()
                    Priority = MailPriority.High

                Case EmailTypeEnum.Generic
                    MessageBody = My.Resources.EmailResources.GenericEmail.ToString()
                    Subject = "Notification"

                Case EmailTypeEnum.LicenseExpiry
                    MessageBody = My.Resources.EmailResources.LicenseExpiryEmail.ToString()
                    Priority = MailPriority.High

                Case EmailTypeEnum.SilenceEnded
                    MessageBody = My.Resources.EmailResources.SilenceStoppedEmail.ToString()
                    Priority = MailPriority.High

                Case EmailTypeEnum.LateEpgUpdate
                    MessageBody = My.Resources.EmailResources.LateEPGUpdateEmail.ToString()
                    Priority = MailPriority.High

                Case Else
                    LastError = "Unknown email type"
                    ' This return runs the Finally block, but nothing has been allocated yet, so
                    ' it disposes nothing.
                    Return False
            End Select

            Using mail As New MailMessage()

                mail.From = New MailAddress(FromAddress, "Myriad Logging")
                ' An address that MailAddress rejects is logged and skipped, and the remaining
                ' recipients still get the mail.
                For Each rec In AdminList
                    Try
                        mail.To.Add(New MailAddress(rec.Item1, rec.Item2))
                    Catch
                        Append($"Could not parse email address {rec.Item1}", DebugMode.Normal, DebugIndent.None)
                    End Try
                Next

                mail.Subject = Subject
                mail.IsBodyHtml = True
                mail.BodyEncoding = Encoding.UTF8
                mail.Priority = Priority

                MessageBody = MessageBody.Replace("#ML5_LOGNAME#", LogName)
                MessageBody = MessageBody.Replace("#ML5_COMPUTERNAME#", My.Computer.Name.ToUpper())
                ' EmailBody is inserted as-is into HTML, so any markup in it is rendered.
                MessageBody = MessageBody.Replace("#ML5_EMAIL_BODY#", EmailBody)

                MessageBody = MessageBody.Replace("#COMPANY#", "GaldeLio")
                MessageBody = MessageBody.Replace("#PRODUCT#", "Myriad Logging")
                MessageBody = MessageBody.Replace("#YEAR#", CStr(Now.Year))

                ' With no image, the placeholder is removed. With an image, it is replaced only
                ' for the two silence types.
                If EmbeddedImage IsNot Nothing Then
                    If EmailType = EmailTypeEnum.SilenceDetected Then
                        MessageBody = MessageBody.Replace("#ML5_SILENCE_IMAGE#", "<br/>The image shows the audio levels at the time of the silence.<br /><br/><img src='cid:embeddedImage'/>")
                    ElseIf EmailType = EmailTypeEnum.SilenceEnded Then
                        MessageBody = MessageBody.Replace("#ML5_SILENCE_IMAGE#", "<br/>The image shows the audio levels at the end of the silence.<br /><br/><img src='cid:embeddedImage'/>")
                    End If
                Else
                    MessageBody = MessageBody.Replace("#ML5_SILENCE_IMAGE#", "")
                End If

                Append("Creating alternate email view", DebugMode.Normal, DebugIndent.None)
                ' The HTML view carries the body, and the linked image resource is added to this
                ' view rather than to the message.
                htmlView = AlternateView.CreateAlternateViewFromString(MessageBody, Nothing, MediaTypeNames.Text.Html)
                If EmbeddedImage IsNot Nothing Then
                    Append("Embedding image", DebugMode.Normal, DebugIndent.None)
                    ' The stream must stay open until Send has read it, so it is disposed only in
                    ' Finally. Position is reset to 0 because Save leaves it at the end.
                    ImageMemoryStream = New System.IO.MemoryStream()
                    EmbeddedImage.Save(ImageMemoryStream, ImageFormat.Png)
                    ImageMemoryStream.Position = 0
                    Dim imageType As New ContentType("image/png")
                    image = New LinkedResource(ImageMemoryStream)
                    ' Must match the cid:embeddedImage reference written into the body above.
                    image.ContentId = "embeddedImage"
                    image.ContentType = imageType
                    htmlView.LinkedResources.Add(image)
                End If

                mail.AlternateViews.Add(htmlView)
                ' Mono's SmtpClient sends a lone alternate view without its linked image when the
                ' body is empty; with the same HTML as the body it sends the view whole.
                If EmbeddedImage IsNot Nothing Then mail.Body = MessageBody


                Using smtp As New SmtpClient(SMTPServer, Port)

                    ' Without this branch, the client keeps its default credential settings.
                    If UseCredentials Then
                        smtp.UseDefaultCredentials = False
                        smtp.Credentials = New Net.NetworkCredential(Username, Password)
                    End If

                    ' Mono's SmtpClient has no ServicePoint (NotImplementedException); the idle
                    ' time only tunes the connection, so the mail goes without it there.
                    Try
                        smtp.ServicePoint.MaxIdleTime = 2
                    Catch ex As NotImplementedException
                    End Try
                    smtp.EnableSsl = UseSSL
                    smtp.DeliveryMethod = SmtpDeliveryMethod.Network
                    Append("Sending email", DebugMode.Normal, DebugIndent.None)
                    smtp.Send(mail)
                    ' Runs only after Send succeeds, so a failed send does not restart the
                    ' throttle window.
                    UpdateLastSent(LastSentSettingName, Date.Now)
                End Using

            End Using

            LastError = ""
            RetVal = True

        Catch ex As Exception
            ' Records the email type, the server and the exception message for the caller.
            ' SMTPServer may still be empty here if the failure happened before it was read.
            LastError = String.Format("Failed to send email of type {0} via {1}: {2}", EmailType.ToString(), SMTPServer, ex.Message)
            AppendException(DebugMode.Normal, ex)
            RetVal = False
        Finally
            ' The stream, the view and the image are disposed on every path through the Try,
            ' whether the send succeeded or failed.
            If Not ImageMemoryStream Is Nothing Then
                ImageMemoryStream.Dispose()
            End If
            If Not htmlView Is Nothing Then
                htmlView.Dispose()
            End If
            If Not image Is Nothing Then
                image.Dispose()
            End If
        End Try
        ExitMethod(DebugMode.Normal)
        Return RetVal
    End Function

    ''' <summary>
    ''' Runs the same InternalSendEmail on a thread-pool task, and, like SendEmail, turns exceptions
    ''' into False.
    ''' </summary>
    Public Async Function SendEmailAsync() As Task(Of Boolean)
        EnterMethod(DebugMode.Normal)
        Dim RetVal As Boolean
        Try
            RetVal = Await Task.Run(Function() InternalSendEmail())
        Catch ex As Exception
            AppendException(DebugMode.Normal, ex)
            RetVal = False
        End Try
        ExitMethod(DebugMode.Normal)
        Return RetVal
    End Function

End Class
