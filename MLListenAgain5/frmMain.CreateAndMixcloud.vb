' Drives creation of a Listen Again output and handles Mixcloud sign-in and item editing for the
' form. The Create button builds a new ListenAgainCreator and runs ValidateConfigAsync against the
' form's Configuration and input controls. Only when validation returns True does it hand over the
' configuration, with the form as progress callback, and await creation. mCreator is shared with
' the Cancel button. Configuration.MixcloudAuthToken is copied from the shared Mixcloud publisher
' both during validation and on an explicit log-in.
Option Strict On
Imports GaldeLio.Common5
Imports System.Windows

Imports GaldeLio.MLCore5
Imports GaldeLio.Publishing5
Imports GaldeLio.Publishing5.Mixcloud
Imports System.IO
Imports System.Xml.Serialization


Partial Public Class frmMain

    Inherits System.Windows.Forms.Form

    Implements IProgressCallback

    ''' <summary>
    ''' Holds what type of source file was last loaded - simply for switching between save buttons
    ''' </summary>
    Enum LastSourceTypeEnum
        Catalogue
        SQLServerDirect
    End Enum

    ''' <summary>
    ''' Each click replaces the creator with a fresh one. Exceptions are reported here rather than
    ''' rethrown, because an exception leaving an Async Sub would be raised on the UI context.
    ''' </summary>
    Private Async Sub cmdCreate_Click(sender As Object, e As EventArgs) Handles cmdCreate.Click

        Dim pMode = DebugMode.Normal

        ___BRDebug.EnterMethod2(pMode, "", "cmdCreate_Click", "D:\Developer\Repos\MyriadLogging5\MLListenAgain5\frmMain.vb", 958)

        Try
            mCreator = New ListenAgainCreator
            If Await ValidateConfigAsync() Then

                With mCreator

                    .Configuration = Me.Configuration
                    .ProgressCallback = Me

                    Await .CreateListenAgainAsync

                End With

            End If

        Catch Ex As Exception
            ___BRDebug.ReportError("creating the Listen Again", Ex, False)

        Finally
            ___BRDebug.ExitMethod2(DebugMode.Normal, "", "cmdCreate_Click", "D:\Developer\Repos\MyriadLogging5\MLListenAgain5\frmMain.vb", 989)
            ' The creator is closed in every case, including when validation returned False and
            ' the creator never ran.
            Me.mCreator.Close()

        End Try

    End Sub

    ''' <summary>
    ''' Returns True only when every check passes. The first failing check throws, and its message
    ''' is shown and turned into False, so no exception leaves this function. That includes
    ''' exceptions from the Mixcloud calls.
    ''' </summary>
    Private Async Function ValidateConfigAsync() As Task(Of Boolean)

        Dim lValidateOk As Boolean = False
        ' The message box is marshalled through Me.Invoke so it is shown on the form's UI thread
        ' whichever thread reaches the Catch.
        Dim ErrorHandler As Action(Of String) = Sub(pMessage As String) Me.Invoke(Sub() MsgBox(pMessage, MsgBoxStyle.Exclamation, My.Application.Info.Title))

        Try
            ' Check for missing items - e.g. Output Filename

            If Me.Configuration.LogId <= 0 Then Throw New FormatException("A valid Log has not been selected.")

            ' The parsed value is discarded, so both masked boxes are only checked for being
            ' parseable. The ordering check below uses the configuration's UTC times instead.
            Dim lTimeSpan As TimeSpan

            If Not TimeSpan.TryParse(Me.mskStart.Text, lTimeSpan) Then Throw New FormatException("The Start Time is not valid.")
            If Not TimeSpan.TryParse(Me.mskEnd.Text, lTimeSpan) Then Throw New FormatException("The End Time is not valid.")

            ' Because the comparison is >=, equal start and end times are rejected as well.
            If Configuration.ActualStartTimeUtc >= Configuration.ActualEndTimeUtc Then Throw New FormatException("Start Time is not before End Time.")

            Select Case Configuration.PublishType

                Case ListenAgainConfiguration.PublishDestinationEnum.File

                    If String.IsNullOrWhiteSpace(Me.txtFileDest.Text) Then
                        Throw New FormatException("File destination cannot be empty.")
                    End If

                Case ListenAgainConfiguration.PublishDestinationEnum.Ftp

                    If String.IsNullOrWhiteSpace(Me.txtFTPDest.Text) Then
                        Throw New FormatException("FTP destination cannot be empty.")
                    End If

                Case ListenAgainConfiguration.PublishDestinationEnum.Mixcloud

                    ' TryCast gives Nothing when no Mixcloud item has been set up. In that case
                    ' authorisation still runs, but the section clearing and validation below are
                    ' skipped.
                    Dim lMixcloudUpload = TryCast(Configuration.PublishableItem, MixcloudUpload)

                    ' 28/6/2020 - now using the Mixcloud UI and OAuth - This will allow a login to occur where not previously authorised.
                    Await _mixCloudPublisher.CheckIsAuthorisedAsync(False)
                    ' A new sign-in gives the publisher a new token; the creator reads it from the
                    ' configuration.
                    Configuration.MixcloudAuthToken = DirectCast(_mixCloudPublisher.Settings, MixcloudSettings).AccessToken

                    If lMixcloudUpload IsNot Nothing Then
                        lMixcloudUpload.Sections.Clear()
                        ' Validate runs on an item with no sections. Anything it throws is caught
                        ' below and shown like any other failed check.
                        lMixcloudUpload.Validate()
                    End If

            End Select

            ' The trace file is optional, and only a non-blank entry is checked. For example,
            ' "logs\trace.txt" fails because it is not rooted, while "C:\logs\trace.txt" passes.
            If (Not String.IsNullOrWhiteSpace(Me.txtTraceFile.Text)) Then

                If (Not System.IO.Path.IsPathRooted(Me.txtTraceFile.Text)) Then
                    Throw New FormatException("Trace file path is invalid.")
                End If

            End If

            lValidateOk = True

        Catch ex As Exception

            ErrorHandler(ex.Message)

        End Try

        Return lValidateOk

    End Function

    Private Async Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        ' Only an OK answer forwards the cancel to the creator made by the last Create click.
        If MsgBox("Cancel the file creation ?", MsgBoxStyle.Question Or MsgBoxStyle.OkCancel, My.Application.Info.Title) = MsgBoxResult.Ok Then
            Await mCreator.Cancel()

        End If

    End Sub

#Region "Mixcloud"

    ''' <summary>
    ''' Reuses the configuration's Mixcloud item, creating and attaching one if none exists. It
    ''' copies the title box into the item and opens the publisher's editor positioned over the
    ''' form. The name flows back and the configuration is marked edited only when the editor
    ''' returns True; the panel is refreshed either way.
    ''' </summary>
    Private Async Sub cmdMixcloudMore_Click(sender As Object, e As EventArgs) Handles cmdMixcloudMore.Click
        Dim pMixcloudUpload = TryCast(Me.Configuration.PublishableItem, MixcloudUpload)

        If pMixcloudUpload Is Nothing Then

            pMixcloudUpload = New MixcloudUpload()
            Me.Configuration.PublishableItem = pMixcloudUpload

        End If

        pMixcloudUpload.ShowAudioFilenameEditor = False
        pMixcloudUpload.DoAudioFileVerification = False

        pMixcloudUpload.Name = Me.txtMixcloudTitle.Text

        Dim lMixcloudPublishable As IPublishable = pMixcloudUpload

        _mixCloudPublisher.ParentRect = New Rect(Me.Left, Me.Top, Me.Width, Me.Height)

        If _mixCloudPublisher.EditItem(lMixcloudPublishable) Then

            Me.txtMixcloudTitle.Text = pMixcloudUpload.Name
            Configuration.BeenEdited = True

        End If

        Await UpdateMixcloudPanelAsync()

    End Sub

    Private Async Sub cmdLoginMixcloud_Click(sender As Object, e As EventArgs) Handles cmdLoginMixcloud.Click

        Dim lIsAuthorised As Boolean

        Try
            _mixCloudPublisher.ParentRect = New Rect(Me.Left, Me.Top, Me.Width, Me.Height)
            DirectCast(_mixCloudPublisher.Settings, MixcloudSettings).AccessToken = "" ' Clear the access token to force a new log-in

            ' The configuration gets the new token only on success. After a failure or an
            ' exception, the configuration keeps its old token while the publisher's token stays
            ' blank. Exceptions are logged rather than shown, and the panel is refreshed in every
            ' case.
            lIsAuthorised = Await _mixCloudPublisher.CheckIsAuthorisedAsync(False)

            If lIsAuthorised Then
                Configuration.MixcloudAuthToken = DirectCast(_mixCloudPublisher.Settings, MixcloudSettings).AccessToken
            End If

        Catch ex As Exception
            ___BRDebug.AppendException2(ex)

        End Try

        Await UpdateMixcloudPanelAsync()

    End Sub

#End Region

End Class
