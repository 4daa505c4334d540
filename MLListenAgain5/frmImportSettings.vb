' A dialog for choosing a settings file and ticking which setting groups to import from it. The
' indexer reports each group's tick by enum value. OK closes the dialog only when the file exists
' and at least one group is ticked, and then saves the path as the last imported file.
Imports GaldeLio.Common5
Imports GaldeLio.Common5.ModGeneral

Public Class frmImportSettings
    ''' <summary>
    ''' Each value is used directly as an item position in lvwSettings, so the list items must stay
    ''' in this order.
    ''' </summary>
    Public Enum SettingIndexEnum
        LogSourceSettings = 0
        StartEndTimeSettings = 1
        AudioFormatSettings = 2
        DestinationSettings = 3
        TraceSettings = 4
    End Enum

    Private Sub cmdBrowse_Click(sender As Object, e As EventArgs) Handles cmdBrowse.Click
        Using o As New OpenFileDialog
            With (o)
                Try
                    ' GetParentPath can throw on an empty or malformed path, so the catch falls
                    ' back to the raw text as the file name.
                    .InitialDirectory = My.Computer.FileSystem.GetParentPath(Me.txtFile.Text)
                    If ModGeneral.CheckFileExists(Me.txtFile.Text) Then
                        Dim fi As System.IO.FileInfo = My.Computer.FileSystem.GetFileInfo(Me.txtFile.Text)
                        .FileName = fi.Name
                    Else
                        .FileName = Me.txtFile.Text
                    End If
                Catch ex As Exception
                    .FileName = Me.txtFile.Text
                End Try
                .AddExtension = True
                .Filter = "All Files (*.*)|*.*|PowerLog Listen Again 4 Files (*.lsa)|*.lsa|Myriad Logging Listen Again 5 Files (*.la5)|*.la5"
                ' FilterIndex is 1-based, so 2 selects the .lsa filter, which matches DefaultExt.
                .FilterIndex = 2
                .AddExtension = True
                .DefaultExt = ".lsa"
                If .ShowDialog(Me) = DialogResult.OK Then
                    Me.txtFile.Text = .FileName
                End If
            End With
        End Using
    End Sub

    Default Public ReadOnly Property SettingIsSelected(ByVal index As SettingIndexEnum) As Boolean
        Get
            ' Out-of-range indices read as unticked instead of throwing.
            If CInt(index) < 0 OrElse CInt(index) >= lvwSettings.Items.Count Then
                Return False
            End If
            Return lvwSettings.Items(index).Checked
        End Get
    End Property


    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click
        If Not CheckFileExists(Me.txtFile.Text) Then
            ___BRDebug.ReportError("opening the specified configuration file", "File not found", False)
            Return
        End If
        Dim AnySelected As Boolean
        ' The loop runs from 0 to the last enum value, covering all five groups.
        For i As Integer = 0 To SettingIndexEnum.TraceSettings
            If SettingIsSelected(i) Then
                AnySelected = True
                Exit For
            End If
        Next
        If Not AnySelected Then
            MsgBox("Please select at least one setting to import.", MsgBoxStyle.Exclamation)
            Exit Sub
        End If
        My.Settings.LastImportedFile = Me.txtFile.Text
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub txtFile_TextChanged(sender As Object, e As EventArgs) Handles txtFile.TextChanged
        If CheckFileExists(Me.txtFile.Text) Then
            ' The check ignores case. It only greys the item and leaves it ticked, and the colour
            ' is left as it was while the path does not exist.
            If Me.txtFile.Text.ToUpper.EndsWith(".LA5") Then
                Me.lvwSettings.Items(SettingIndexEnum.LogSourceSettings).ForeColor = Color.Black
            Else
                Me.lvwSettings.Items(SettingIndexEnum.LogSourceSettings).ForeColor = Color.LightGray
            End If
        End If
    End Sub
End Class
