Imports System.IO

''' <summary>
''' The export and compile dialog: the time ranges of a log, in list order, into one audio file in the
''' chosen folder, name and format. The log's own format is copied as it is; any other goes through
''' the converter, as a Quick Export does.
''' </summary>
Public Class frmCompilation

    ''' <summary>
    ''' Set by the caller before showing the dialog. When True, the banner and title read "Export"
    ''' and Compile writes no HTML report.
    ''' </summary>
    Public Property IsExporting As Boolean
    Public Property View As UIViewModel
    ''' <summary>
    ''' List order matters. The first item's start and the last item's end name the file, even if an
    ''' earlier item starts later.
    ''' </summary>
    Public Property CompilationTimeRanges As New List(Of CompilationTimeRange)
    Public Property LogInfo As LogConnectionInfo

    ''' <summary>
    ''' The format used for the output. If it equals LoggingAudioFormat.Default, the compiled file
    ''' is copied as it is. Any other format goes through the converter.
    ''' </summary>
    Private mFormat As LoggingAudioFormat
    ''' <summary>
    ''' A new compiler is created on each Compile call. WithEvents keeps the ProgressUpdate handler
    ''' attached to whichever instance is current.
    ''' </summary>
    Private WithEvents mCompiler As LoggingCompiler
    ''' <summary>
    ''' Read as ticks by the progress handler, which does nothing while this is zero or less.
    ''' </summary>
    Private mTotalDuration As Long
    ''' <summary>
    ''' True only while Compile runs. It makes Cancel stop the compiler instead of closing, and it
    ''' blocks FormClosing.
    ''' </summary>
    Private mRunning As Boolean
    ''' <summary>
    ''' Set by Cancel. cmdOK_Click reads it to tell a cancel from a failure.
    ''' </summary>
    Private mCancelled As Boolean

    Private Sub frmCompilation_Load(sender As Object, e As EventArgs) Handles Me.Load
        If IsExporting Then lblBannerText.Text = "Export"
        Text = lblBannerText.Text
        mFormat = LoggingAudioFormat.FromString(My.Settings.DefaultCompilationFormat)
        ' An empty or unparsable saved format falls back to the default format.
        If mFormat Is Nothing Then mFormat = LoggingAudioFormat.Default()
        lblFormat.Text = mFormat.ToNiceString()
        ' The last folder is reused only if it still exists.
        txtFolder.Text = If(Directory.Exists(My.Settings.LastCompilationPath), My.Settings.LastCompilationPath, My.Settings.DefaultExportDirectory)
        ' OK stays disabled unless there is at least one range and a log.
        Dim hasRanges = CompilationTimeRanges IsNot Nothing AndAlso CompilationTimeRanges.Count > 0 AndAlso LogInfo IsNot Nothing
        If hasRanges AndAlso Not String.IsNullOrWhiteSpace(My.Settings.DefaultExportFilenameFormat) Then
            Dim first = CompilationTimeRanges.First.StartTime.ToLocalTime, last = CompilationTimeRanges.Last.EndTime.ToLocalTime
            txtFilename.Text = ExportPlaceholders.Format(My.Settings.DefaultExportFilenameFormat, first, last, LogInfo.LogName)
        Else
            ' With no ranges or no filename pattern, the name last typed is offered again.
            txtFilename.Text = My.Settings.LastExportFilename
        End If
        cmdOK.Enabled = hasRanges
    End Sub

    Private Sub cmdBrowse_Click(sender As Object, e As EventArgs) Handles cmdBrowse.Click
        Using dlg As New FolderBrowserDialog With {.SelectedPath = txtFolder.Text}
            If dlg.ShowDialog(Me) = DialogResult.OK Then txtFolder.Text = dlg.SelectedPath
        End Using
    End Sub

    Private Sub cmdChangeFormat_Click(sender As Object, e As EventArgs) Handles cmdChangeFormat.Click
        Using frm As New frmAudioFormat()
            frm.Icon = Me.Icon
            frm.Format = mFormat
            If frm.ShowDialog(Me) = DialogResult.OK Then
                mFormat = frm.Format
                lblFormat.Text = mFormat.ToNiceString()
            End If
        End Using
    End Sub

    Private Async Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click
        Dim folder = txtFolder.Text.Trim
        Dim name = SanitizeFilename(txtFilename.Text.Trim)
        If Not Directory.Exists(folder) OrElse name = "" Then
            MessageBox.Show(Me, "Please choose an existing folder and a file name.", My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        ' The comparison ignores case, so "show.WAV" is kept as it is when the extension is ".wav"
        ' instead of becoming "show.WAV.wav".
        If Not name.EndsWith(mFormat.Extension, StringComparison.OrdinalIgnoreCase) Then name &= mFormat.Extension
        Dim destination = Path.Combine(folder, name)
        ' If the user declines, nothing is saved and the dialog stays open.
        If File.Exists(destination) AndAlso MessageBox.Show(Me, $"{destination} already exists. Do you want to replace it?", My.Application.Info.Title, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
            Exit Sub
        End If
        My.Settings.LastCompilationPath = folder
        ' This is the text as typed, before sanitising and adding the extension.
        My.Settings.LastExportFilename = txtFilename.Text.Trim

        mRunning = True
        mCancelled = False
        ' Cancel is left enabled so a running compilation can be stopped.
        For Each c As Control In {txtFolder, cmdBrowse, txtFilename, cmdChangeFormat, cmdOK}
            c.Enabled = False
        Next
        ' Compile runs on the thread pool. The await resumes here on the UI thread, so setting
        ' DialogResult and showing the message below are done on the UI thread.
        Dim failure = Await Task.Run(Function() Compile(destination))
        mRunning = False
        If failure = "" Then
            DialogResult = DialogResult.OK
        ElseIf mCancelled Then
            DialogResult = DialogResult.Cancel
        Else
            MessageBox.Show(Me, $"The {lblBannerText.Text.ToLower} failed:{Environment.NewLine}{Environment.NewLine}{failure}", My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            For Each c As Control In {txtFolder, cmdBrowse, txtFilename, cmdChangeFormat, cmdOK}
                c.Enabled = True
            Next
        End If
    End Sub

    ''' <summary>
    ''' Compiles the ranges into a temporary WAV file, converts it when the format asks for it, and
    ''' moves the result to the destination. Returns "" on success, else what went wrong.
    ''' </summary>
    Private Function Compile(destination As String) As String
        ' Each temporary name is recorded before it is used, so Finally removes it whether Compile
        ' succeeds, fails or is cancelled.
        Dim tempFiles As New List(Of String)
        Try
            mCompiler = New LoggingCompiler
            Dim items = GetAudioSegments(LogInfo, CompilationTimeRanges, mTotalDuration)
            If items Is Nothing OrElse items.Count = 0 Then Return "There is no audio in the chosen times."
            mCompiler.UsePreviewAudio = View IsNot Nothing AndAlso View.UsePreviewAudioExport
            mCompiler.LogInfo = LogInfo
            mCompiler.OutputFilename = destination
            mCompiler.OutputFormat = mFormat
            ' GetTempFileName creates a unique empty file. The next two names append ".wav" once
            ' and then twice, for example X.tmp, X.tmp.wav and X.tmp.wav.wav, and all three are
            ' tracked.
            mCompiler.TempFilename = My.Computer.FileSystem.GetTempFileName()
            tempFiles.Add(mCompiler.TempFilename)
            mCompiler.TempFilename &= ".wav"
            tempFiles.Add(mCompiler.TempFilename)
            mCompiler.TempWavFilename = mCompiler.TempFilename & ".wav"
            tempFiles.Add(mCompiler.TempWavFilename)
            ' The compiler works at the chosen format's frequency and channels, and the same
            ' values are passed to the converter as its input.
            If Not mCompiler.Initialise(mFormat.Frequency, mFormat.Channels) Then Return "The compiler failed to initialise."
            mCompiler.Items = items
            mCompiler.Run()
            ' StopAsync makes Run return early. This check keeps a partial file from reaching the
            ' destination.
            If mCancelled Then Return "Cancelled"

            Dim result = mCompiler.TempFilename
            If Not mFormat.Equals(LoggingAudioFormat.Default) Then
                Dim converterPath = QuickExportItem.GetConverterPath()
                If Not CheckFileExists(converterPath) Then Return "Converter not found"
                ' The converter writes into a fresh temporary file, which is tracked so it is
                ' deleted afterwards.
                Dim converted = My.Computer.FileSystem.GetTempFileName()
                tempFiles.Add(converted)
                Dim fcp As New FileConverter.FileConverterParams With {
                    .SourceFile = mCompiler.TempFilename, .RootDir = Path.GetTempPath(), .InFrequency = mFormat.Frequency, .InChannels = mFormat.Channels,
                    .OutFormat = mFormat, .DestFile = converted, .TimeOut = 600000, .LogName = LogInfo.LogName, .IsLogProcessorConversion = False}
                Dim returnCode = New FileConverter With {.ConverterPath = converterPath}.Convert(fcp)
                ' The return code's name becomes the failure message.
                If returnCode <> ConverterReturnCodeEnum.Ok Then Return $"{returnCode}"
                result = converted
            End If
            ' File.Copy without overwrite throws if the target exists, so the old file is deleted
            ' first. The user already agreed to replace it.
            If File.Exists(destination) Then File.Delete(destination)
            File.Copy(result, destination)
            ' A compilation keeps the compiler's report of its ranges beside it.
            If Not IsExporting AndAlso Not String.IsNullOrEmpty(mCompiler.CompilationReport) Then File.WriteAllText(Path.ChangeExtension(destination, ".html"), mCompiler.CompilationReport)
            Return ""
        Catch ex As Exception
            ' The exception is logged and its message returned, and cmdOK_Click shows that
            ' message.
            BRDebug.AppendException(DebugMode.Normal, ex)
            Return ex.Message
        Finally
            For Each f In tempFiles
                Try
                    ' Each deletion has its own Try, so one locked temporary file does not stop
                    ' the others from being removed.
                    If File.Exists(f) Then File.Delete(f)
                Catch ex As Exception
                End Try
            Next
        End Try
    End Function

    Private Sub mCompiler_ProgressUpdate(sender As Object, e As LoggingCompiler.ProgressEventArgs) Handles mCompiler.ProgressUpdate
        If mTotalDuration > 0 Then
            ' For example, 90 s processed of a total of 1,800,000,000 ticks (180 s) gives 50.
            ' Math.Min keeps overshoot at 100.
            Dim percent = CInt(Math.Min(100, e.SecondsProcessed / TimeSpan.FromTicks(mTotalDuration).TotalSeconds * 100.0))
            ' BeginInvoke queues the update on the UI thread without waiting for it.
            pbProgress.BeginInvoke(Sub() pbProgress.Value = percent)
        End If
    End Sub

    Private Async Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        If mRunning Then
            mCancelled = True
            cmdCancel.Enabled = False
            ' The form stays open. It closes with Cancel once Compile returns to cmdOK_Click.
            Await mCompiler.StopAsync()
        Else
            DialogResult = DialogResult.Cancel
        End If
    End Sub

    Private Sub frmCompilation_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' The window stays while a compilation runs: Cancel stops it first.
        e.Cancel = mRunning
    End Sub

End Class
