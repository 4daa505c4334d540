' Dialog that writes a one-line Windows batch file which relaunches the running executable against
' a chosen Listen Again configuration file. The two browse buttons seed a save or open dialog from
' the current text box path and write the choice back. Create checks both paths and asks before
' overwriting, then builds the command line from the checkboxes and writes it. Both text boxes
' select their contents on focus.
Imports System.IO
Imports System.Text

Public Class frmCreateBatchFile

    Private Sub cmdBrowseBatchFile_Click(sender As System.Object, e As System.EventArgs) Handles cmdBrowseBatchFile.Click
        Using ofd As New SaveFileDialog
            With ofd


                ' Any path the FileSystem helpers reject, such as empty or malformed text, lands
                ' in the Catch, which falls back to the raw text as the file name.
                Try

                    .InitialDirectory = My.Computer.FileSystem.GetParentPath(txtFile.Text)

                    ' An existing file contributes only its name because InitialDirectory already
                    ' points at its folder.
                    If CheckFileExists(txtFile.Text) Then
                        Dim fi As FileInfo = My.Computer.FileSystem.GetFileInfo(txtFile.Text)

                        .FileName = fi.Name

                    Else
                        .FileName = txtFile.Text

                    End If

                Catch ex As Exception
                    .FileName = txtFile.Text
                End Try

                If String.IsNullOrWhiteSpace(.FileName) Then .FileName = "CreateListenAgain.bat"

                .AddExtension = True
                .Filter = "All Files (*.*)|*.*|Windows Batch Files (*.bat)|*.bat"
                .FilterIndex = 2
                .AddExtension = True
                .DefaultExt = ".bat"

                If .ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                    txtFile.Text = .FileName
                End If
            End With
        End Using
    End Sub


    Private Sub cmdBrowseListenAgainFile_Click(sender As System.Object, e As System.EventArgs) Handles cmdBrowseListenAgainFile.Click
        Using ofd As New OpenFileDialog
            With ofd


                Try

                    .InitialDirectory = My.Computer.FileSystem.GetParentPath(txtInputFile.Text)

                    If CheckFileExists(txtInputFile.Text) Then
                        Dim fi As FileInfo = My.Computer.FileSystem.GetFileInfo(txtInputFile.Text)

                        .FileName = fi.Name

                    Else
                        .FileName = txtInputFile.Text

                    End If

                Catch ex As Exception
                    .FileName = txtInputFile.Text
                End Try

                If String.IsNullOrWhiteSpace(.FileName) Then .FileName = "ListenAgain.la5"

                ' Path checks are off so a configuration file that does not exist yet can still be
                ' chosen.
                .CheckFileExists = False
                .CheckPathExists = False
                .Filter = "All Files (*.*)|*.*|Myriad Logging Listen Again 5 Files (*.la5)|*.la5"
                .FilterIndex = 2
                .AddExtension = True
                .DefaultExt = ".la5"


                If .ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                    txtInputFile.Text = .FileName
                End If
            End With
        End Using
    End Sub

    Private Sub cmdCreate_Click(sender As System.Object, e As System.EventArgs) Handles cmdCreate.Click

        If String.IsNullOrWhiteSpace(txtFile.Text) Then
            MsgBox("Please enter an output filename.", MsgBoxStyle.Exclamation, My.Application.Info.Title)

        ElseIf CheckFileExists(txtInputFile.Text) = False Then
            MsgBox("Please select a Listen Again configuration file.", MsgBoxStyle.Exclamation, My.Application.Info.Title)

        Else

            If CheckFileExists(txtFile.Text) Then

                ' DefaultButton2 makes No the default answer, so pressing Enter leaves the
                ' existing file untouched.
                Select Case MsgBox(String.Format("The file '{0}' already exists.{1}{2}Do you want to overwrite it ?", txtFile.Text, Environment.NewLine, Environment.NewLine), MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2)
                    Case MsgBoxResult.Yes
                    Case MsgBoxResult.No
                        Exit Sub
                End Select
            End If
            Try


                ' The batch file launches whichever executable is running now, by its full path.
                Dim f As String = Reflection.Assembly.GetExecutingAssembly.Location

                ' Percent signs are doubled because a batch file would otherwise expand them as
                ' variables; for example C:\50%\app.exe is written as "C:\50%%\app.exe". The
                ' quotes keep paths with spaces together as one argument.
                Dim sb As New StringBuilder("""" & f.Replace("%", "%%") & """")
                sb.Append(String.Format(" /FILENAME=""{0}""", txtInputFile.Text.Replace("%", "%%")))

                ' Each ticked option appends its switch in a fixed order: /CREATE, /SILENT, /EXIT,
                ' /DEBUG.
                If chkAutoCreate.Checked Then sb.Append(" /CREATE")
                If chkSilent.Checked Then sb.Append(" /SILENT")
                If chkAutoExit.Checked Then sb.Append(" /EXIT")
                If chkDebug.Checked Then sb.Append(" /DEBUG")

                ' WriteAllText replaces any existing file, which the prompt above has already
                ' confirmed.
                File.WriteAllText(txtFile.Text, sb.ToString)
                MsgBox("Batch file created.", MsgBoxStyle.Information, My.Application.Info.Title)


            Catch ex As Exception
                ReportError("creating the Batch file", ex, False)
            End Try

        End If

    End Sub


    Private Sub txtFile_GotFocus(sender As Object, e As System.EventArgs) Handles txtFile.GotFocus
        ' Deferred selection, as in USelectTextBox, so the click that focuses the box does not
        ' clear it.
        BeginInvoke(New Action(Sub()
                                   txtFile.SelectAll()

                               End Sub))

    End Sub

    Private Sub txtInputFile_GotFocus(sender As Object, e As System.EventArgs) Handles txtInputFile.GotFocus
        BeginInvoke(New Action(Sub()
                                   txtInputFile.SelectAll()

                               End Sub))

    End Sub

End Class
