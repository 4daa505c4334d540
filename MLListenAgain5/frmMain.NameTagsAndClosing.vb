' Asks whether to save an edited configuration when the form closes, and can cancel the close.
' Also shows one shared name-tag menu under any of three add buttons and inserts the chosen tag
' into the text box for the current publish type. It copies the cue-file checkbox into the
' configuration and disposes the designer components.
Imports System.Security.Cryptography
Imports GaldeLio.MLCore5
Imports System.Net.Mail
Imports GaldeLio.Multimedia5
Imports GaldeLio.Common5

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form
    Implements IProgressCallback

    'Required by the Windows Form Designer

#Region "Event Handlers"
    Private Sub frmMain_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' The prompt appears only when the configuration has a path and has been edited.
        If Configuration.Path > "" AndAlso Configuration.BeenEdited Then
            Select Case MsgBox(String.Format("The current configuration has been modified.{0}{1}Do you want to save the changes ?", Environment.NewLine, Environment.NewLine), MsgBoxStyle.Question + MsgBoxStyle.YesNoCancel, My.Application.Info.Title)
                Case MsgBoxResult.Yes
                    ' If saving fails, the close is cancelled so the edits are not lost.
                    If Not SaveConfiguration() Then e.Cancel = True
                ' Choosing No lets the form close without saving.
                Case MsgBoxResult.No
                Case MsgBoxResult.Cancel
                    e.Cancel = True
            End Select
        End If
    End Sub

    Private Sub cmdMixcloudAddNameTag_Click(sender As Object, e As EventArgs) Handles cmdMixcloudAddNameTag.Click
        ' Passing the button's Height as the Y offset opens the menu just under the button's
        ' bottom-left corner.
        cmsNameTags.Show(cmdMixcloudAddNameTag, New Point(0, cmdMixcloudAddNameTag.Height))
    End Sub

    Private Sub cmsNameTags_ItemClicked(sender As Object, e As ToolStripItemClickedEventArgs) Handles cmsNameTags.ItemClicked
        ' All three buttons share this menu, so the target box depends on the publish type, not on
        ' which button opened it. A publish type not listed here inserts nothing.
        Select Case Configuration.PublishType
            Case ListenAgainConfiguration.PublishDestinationEnum.File
                ' The item's Tag holds the tag text, which replaces the current selection or is
                ' inserted at the caret.
                txtFileDest.SelectedText = CStr(e.ClickedItem.Tag)
            Case ListenAgainConfiguration.PublishDestinationEnum.Ftp
                txtFTPDest.SelectedText = CStr(e.ClickedItem.Tag)
            Case ListenAgainConfiguration.PublishDestinationEnum.Mixcloud
                txtMixcloudTitle.SelectedText = CStr(e.ClickedItem.Tag)
        End Select
    End Sub

    Private Sub cmdFtpAddNameTag_Click(sender As Object, e As EventArgs) Handles cmdFtpAddNameTag.Click
        cmsNameTags.Show(cmdFtpAddNameTag, New Point(0, cmdFtpAddNameTag.Height))
    End Sub

    Private Sub cmdFileAddNameTag_Click(sender As Object, e As EventArgs) Handles cmdFileAddNameTag.Click
        cmsNameTags.Show(cmdFileAddNameTag, New Point(0, cmdFileAddNameTag.Height))
    End Sub

    Private Sub chkCreateCueFile_CheckedChanged(sender As Object, e As EventArgs) Handles chkCreateCueFile.CheckedChanged
        Configuration.CreateCueFile = chkCreateCueFile.Checked
    End Sub
#End Region

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block means the base Dispose still runs if disposing the components throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
