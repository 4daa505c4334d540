' A user control that shows and runs one quick export of a single time range from a log into an
' audio file. AddItem stores the range and reserves a unique output name, checked against the
' shared QuickExportManager.Filenames list and against the disk. RunQuickExport then builds the
' segments on a worker thread and starts the compiler. The compiler's ProgressUpdate events drive
' the progress bar, and its ExportCompleted event optionally converts the output, copies the
' result to the destination and raises Completed with a reason. Cancel only sets a flag and stops
' the compiler; ExportCompleted turns that flag into the Cancelled outcome.
Imports System.IO
Imports System.Threading
Imports GaldeLio.MLCore5

Public Class QuickExportItem

    ''' <summary>
    ''' CreateFilename joins this with the reserved name, so it must be set before AddItem.
    ''' </summary>
    Public Property DestinationDirectory As String = ""
    Public Property DestinationFormat As LoggingAudioFormat
    Public Property SynchronisationContext As WindowsFormsSynchronizationContext
    ''' <summary>
    ''' LogName becomes the filename prefix and is also passed to the compiler and the converter.
    ''' </summary>
    Public Property Log As LogConnectionInfo
    ''' <summary>
    ''' Set on a successful or converting run as the sum of SecondsCompiled over every compiler
    ''' item.
    ''' </summary>
    Public Property TimeCompiled As TimeSpan

    Public Event Completed(ByVal sender As Object, ByVal e As CompletionEventArgs)
    Public Event RemoveFromList(ByVal sender As Object, ByVal e As EventArgs)

    ''' <summary>
    ''' Collects every temporary path created for this export, including names that may never exist
    ''' on disk.
    ''' </summary>
    Dim _TempFiles As New List(Of String)
    ''' <summary>
    ''' Read as ticks when converting compiler progress into a percentage.
    ''' </summary>
    Private _totalDuration As Long
    ''' <summary>
    ''' WithEvents lets the ProgressUpdate and ExportCompleted handlers below attach to this
    ''' instance.
    ''' </summary>
    Private WithEvents _compiler As New LoggingCompiler
    ''' <summary>
    ''' After CreateFilename this holds the full destination path, and the context menu checks it
    ''' for existence.
    ''' </summary>
    Private _outputFilename As String = ""
    Private _isCompleted As Boolean
    Private _isCancelled As Boolean
    Private _filename As String
    Private _status As StatusEnum = StatusEnum.Queued
    ''' <summary>
    ''' Shown by the status link when the export fails, so it must be assigned before Status becomes
    ''' Failed.
    ''' </summary>
    Private _error As String = ""

    Private _item As CompilationTimeRange


    Public Enum StatusEnum
        Queued
        Exporting
        Converting
        Completed
        Cancelled
        Failed
    End Enum

    Public Enum CompletionReasonEnum
        Succeeded
        Failed
        Cancelled
    End Enum

    Public Class CompletionEventArgs
        Inherits EventArgs

        Public Sub New(ByVal completionReason As CompletionReasonEnum)
            _Reason = completionReason
        End Sub

        Private _Reason As CompletionReasonEnum
        Public ReadOnly Property Reason As CompletionReasonEnum
            Get
                Return _Reason
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Set from the worker thread and from compiler events, so the UI update goes through Invoke.
    ''' _status is stored first, so the getter changes at once.
    ''' </summary>
    Property Status As StatusEnum
        Get
            Return _status
        End Get
        Set(ByVal value As StatusEnum)
            _status = value

            Dim displayValue As String = ""

            ' Stays False for every state except Failed, where the link label replaces the plain
            ' label.
            Dim showLink As Boolean
            Select Case _status
                Case StatusEnum.Queued
                    displayValue = "Queued"
                Case StatusEnum.Exporting
                    displayValue = "Exporting..."
                Case StatusEnum.Converting
                    displayValue = "Converting..."
                Case StatusEnum.Completed
                    displayValue = "Completed"
                Case StatusEnum.Cancelled
                    displayValue = "Cancelled"
                Case StatusEnum.Failed
                    displayValue = "Failed"
                    showLink = True
            End Select

            ' _error is read when the delegate runs, which is why the failure paths set _error
            ' before Status.
            Invoke(Sub()
                       If showLink Then
                           lnkStatus.Tag = _error
                           lnkStatus.Visible = True
                           lblStatus.Visible = False
                       Else
                           lblStatus.Text = displayValue
                           lnkStatus.Visible = False
                           lblStatus.Visible = True
                       End If
                   End Sub)
        End Set
    End Property

    ReadOnly Property IsCompleted As Boolean
        Get
            Return _isCompleted
        End Get
    End Property

    ReadOnly Property IsCancelled As Boolean
        Get
            Return _isCancelled
        End Get
    End Property

    ReadOnly Property OutputFilename As String
        Get
            Return _outputFilename
        End Get
    End Property

    ''' <summary>
    ''' Needs Log, DestinationFormat and DestinationDirectory already set, because CreateFilename
    ''' reads all three.
    ''' </summary>
    Sub AddItem(ByVal item As CompilationTimeRange)
        _item = item

        CreateFilename()
        lblFilename.Text = _outputFilename
        Status = StatusEnum.Queued
    End Sub

    ''' <summary>
    ''' Builds LogName-start-end, with both times in yyyy-MM-dd-HHmmss form. If "name.ext" is taken
    ''' it tries "name [1].ext", then "name [2].ext", and so on.
    ''' </summary>
    Private Sub CreateFilename()
        _outputFilename = Log.LogName & "-"
        _outputFilename &= _item.StartTime.ToString("yyyy-MM-dd-HHmmss") & "-" & _item.EndTime.ToString("yyyy-MM-dd-HHmmss")

        'sanitise filename
        _outputFilename = SanitizeFilename(_outputFilename)

        'make sure filename is unque
        Dim count As Integer = 0
        Dim ls_output = _outputFilename & DestinationFormat.Extension
        ' The lowercase lookup makes names clash regardless of case among reserved items. The disk
        ' check also skips files left by earlier exports.
        Do While QuickExportManager.Filenames.Contains(ls_output.ToLower) Or My.Computer.FileSystem.FileExists(IO.Path.Combine(DestinationDirectory, ls_output))
            count += 1
            ls_output = _outputFilename & String.Format(" [{0}]", count) & DestinationFormat.Extension
        Loop

        _outputFilename = ls_output
        _filename = ls_output
        ' Reserving the name here makes any later item skip it, even before this file exists.
        QuickExportManager.Filenames.Add(_outputFilename.ToLower)

        ' The directory is added only after uniqueness is settled, so the shared list holds bare
        ' names.
        _outputFilename = IO.Path.Combine(DestinationDirectory, _outputFilename)
    End Sub

    Private Sub RaiseCompletedEvent(ByVal reason As CompletionReasonEnum)
        ' Set before raising, so handlers already see IsCompleted as True.
        _isCompleted = True
        RaiseEvent Completed(Me, New CompletionEventArgs(reason))
    End Sub

    Private Sub UpdateProgress(ByVal progress As Integer)
        ' Marshalled to the UI thread because progress arrives from compiler events.
        pbProgress.Invoke(Sub() pbProgress.Value = progress)
    End Sub

    ''' <summary>
    ''' Only requests a stop. The Cancelled completion is raised later by ExportCompleted when it
    ''' sees _isCancelled.
    ''' </summary>
    Public Sub Cancel()
        _isCancelled = True
        cmdCancel.Enabled = False
        Status = StatusEnum.Cancelled
        _compiler.[StopAsync]()
    End Sub

    Private Sub DeleteTempFiles()
        For Each file As String In _TempFiles
            ' Each delete has its own Try, so a locked or missing file doesn't stop the rest.
            Try
                My.Computer.FileSystem.DeleteFile(file)
            Catch ex As Exception

            End Try
        Next
    End Sub

    Private Sub _compiler_ProgressUpdate(ByVal sender As Object, ByVal e As LoggingCompiler.ProgressEventArgs) Handles _compiler.ProgressUpdate
        ' Percentage of processed seconds against the total. For example, 30 seconds processed out
        ' of 120 gives 25.
        UpdateProgress(e.SecondsProcessed / TimeSpan.FromTicks(_totalDuration).TotalSeconds * 100.0)
    End Sub

    Private Sub _compiler_ExportCompleted(ByVal sender As Object, ByVal e As EventArgs) Handles _compiler.ExportCompleted
        BRDebug.EnterMethod2(DebugMode.Normal, "")
        ' Cancel is disabled from here because conversion and copying can't be stopped.
        Status = StatusEnum.Converting
        Invoke(Sub() cmdCancel.Enabled = False)
        UpdateProgress(100)

        Try
            ' Routes a user cancellation to the OperationCanceledException handler below, skipping
            ' the conversion and copy.
            If IsCancelled Then Throw New OperationCanceledException("Quick Export was cancelled by user")

            Dim succeeded As Boolean

            Dim ls_tempfile As String = _compiler.TempFilename
            Dim ls_destfile As String = _compiler.OutputFilename

            TimeCompiled = TimeSpan.FromSeconds(_compiler.Items.Select(Function(it As LoggingCompiler.CompilationItem) it.SecondsCompiled).Sum)

            ' Only a non-default format needs the external converter. Default output is copied
            ' straight from the compiler's temp file.
            Dim convert As Boolean = Not DestinationFormat.Equals(LoggingAudioFormat.Default)
            Dim returnCode As ConverterReturnCodeEnum
            Dim converterPath As String
            Dim converterExists As Boolean
            If convert Then

                cmdCancel.Enabled = False

                converterPath = GetConverterPath()
                converterExists = CheckFileExists(converterPath)
                If converterExists Then
                    Dim converter As New FileConverter
                    converter.ConverterPath = converterPath
                    ' Tracked like the compiler temp files. It becomes the copy source only when
                    ' conversion returns Ok.
                    Dim ls_tempFile2 As String = My.Computer.FileSystem.GetTempFileName()
                    _TempFiles.Add(ls_tempFile2)

                    Dim fcp As New FileConverter.FileConverterParams
                    ' Reads the compiler's raw temp output. The input is described as 44100 Hz
                    ' stereo regardless of DestinationFormat.
                    fcp.SourceFile = _compiler.TempFilename
                    fcp.RootDir = Path.GetTempPath()
                    fcp.InFrequency = 44100
                    fcp.InChannels = 2
                    fcp.OutFormat = DestinationFormat
                    fcp.DestFile = ls_tempFile2
                    fcp.TimeOut = 600000
                    fcp.LogName = Log.LogName
                    returnCode = converter.Convert(fcp)
                    succeeded = (returnCode = ConverterReturnCodeEnum.Ok)

                    If succeeded Then
                        ls_tempfile = ls_tempFile2
                    End If
                End If
            End If

            'a conversion was required, but no converter found
            If convert And Not converterExists Then
                Throw New InvalidOperationException("Converter not found")
            End If

            'a conversion was required, but it failed
            If convert And Not succeeded Then
                ' The converter's return code text becomes the error shown to the user.
                Throw New InvalidOperationException($"{returnCode}")
            End If

            Try
                ' The existing destination is removed first because CopyFile without overwrite
                ' throws when the target exists.
                If My.Computer.FileSystem.FileExists(ls_destfile) Then
                    My.Computer.FileSystem.DeleteFile(ls_destfile)
                End If

                My.Computer.FileSystem.CopyFile(ls_tempfile, ls_destfile)
                ' Only the copy source is deleted here; any other temp files stay on disk.
                My.Computer.FileSystem.DeleteFile(ls_tempfile)
            Catch ex As Exception
                Throw
            End Try

            Status = StatusEnum.Completed
            RaiseCompletedEvent(CompletionReasonEnum.Succeeded)
        Catch ex As OperationCanceledException
            BRDebug.Append(ex.Message, DebugMode.Normal, DebugIndent.None)
            Status = StatusEnum.Cancelled
            RaiseCompletedEvent(CompletionReasonEnum.Cancelled)
        Catch ex As Exception
            BRDebug.AppendException(DebugMode.Normal, ex)
            ' Storing the message before Status lets the Failed link show it.
            _error = ex.Message
            Status = StatusEnum.Failed
            RaiseCompletedEvent(CompletionReasonEnum.Failed)
        End Try

        BRDebug.ExitMethod2(DebugMode.Normal, "")
    End Sub

    ''' <summary>
    ''' Tries the ConverterPath value under the 32-bit registry view, then under the native key,
    ''' then the application folder. The last candidate is returned even when it does not exist, so
    ''' callers must check it.
    ''' </summary>
    Friend Shared Function GetConverterPath() As String
        Dim path As String
        ' Appending "" turns a missing value into an empty string, so EndsWith never runs on
        ' Nothing.
        path = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\GaldeLio\Myriad Logging v5\Server", "ConverterPath", "") & ""
        If Not path.EndsWith(IO.Path.DirectorySeparatorChar) Then path &= IO.Path.DirectorySeparatorChar
        path &= "MLConverter5.exe"

        Dim converterExists As Boolean = CheckFileExists(path)
        If Not converterExists Then
            path = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\GaldeLio\Myriad Logging v5\Server", "ConverterPath", "") & ""
            If Not path.EndsWith(IO.Path.DirectorySeparatorChar) Then path &= IO.Path.DirectorySeparatorChar
            path &= "MLConverter5.exe"

            converterExists = CheckFileExists(path)
        End If

        If Not converterExists Then
            path = Application.StartupPath
            If Not path.EndsWith(IO.Path.DirectorySeparatorChar) Then path &= IO.Path.DirectorySeparatorChar
            path &= "MLConverter5.exe"
        End If

        Return path
    End Function

    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        Cancel()
    End Sub

    ''' <summary>
    ''' Right-clicks on the control and on each child control all open the same menu, at the click's
    ''' screen position.
    ''' </summary>
    Private Sub QuickExportItem_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
        If e.Button = MouseButtons.Right Then
            ShowContextMenu(Me.PointToScreen(e.Location))
        End If
    End Sub

    Private Sub pbProgress_MouseDown(sender As Object, e As MouseEventArgs) Handles pbProgress.MouseDown
        If e.Button = MouseButtons.Right Then
            ShowContextMenu(pbProgress.PointToScreen(e.Location))
        End If
    End Sub

    Private Sub lblStatus_MouseDown(sender As Object, e As MouseEventArgs) Handles lblStatus.MouseDown
        If e.Button = MouseButtons.Right Then
            ShowContextMenu(lblStatus.PointToScreen(e.Location))
        End If
    End Sub

    ''' <summary>
    ''' The menu appears only once the export has finished. "Open file location" is enabled only if
    ''' the output file is actually on disk.
    ''' </summary>
    Private Sub ShowContextMenu(ByVal pt As Point)
        Select Case Status
            Case StatusEnum.Queued, StatusEnum.Exporting, StatusEnum.Converting
                'don't show context menu
            Case StatusEnum.Completed, StatusEnum.Cancelled, StatusEnum.Failed
                mnuOpenFileLocation.Enabled = My.Computer.FileSystem.FileExists(_outputFilename)
                cmsMain.Show(pt)
        End Select
    End Sub

    Private Sub mnuRemoveFromList_Click(sender As Object, e As EventArgs) Handles mnuRemoveFromList.Click
        RemoveItemFromList()
    End Sub

    Sub RemoveItemFromList()
        ' The item does not remove itself; whoever handles RemoveFromList does.
        RaiseEvent RemoveFromList(Me, EventArgs.Empty)
    End Sub

    Private Sub mnuOpenFileLocation_Click(sender As Object, e As EventArgs) Handles mnuOpenFileLocation.Click
        Try
            Cursor = Cursors.WaitCursor

            Using proc As New Process()
                proc.StartInfo.FileName = "explorer.exe"
                ' /select makes Explorer open the folder with the output file highlighted. The
                ' quotes keep paths with spaces intact.
                proc.StartInfo.Arguments = String.Format("/e, /select, ""{0}""", _outputFilename)
                proc.StartInfo.UseShellExecute = False
                proc.Start()
            End Using

            Cursor = Cursors.Default
        Catch ex As Exception
            BRDebug.ReportError("opening the Default Export directory", ex, False)
        End Try
    End Sub

    Private Sub QuickExportItem_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' The link sits exactly where the label is, so the Status setter can swap them in place.
        lnkStatus.Left = lblStatus.Left
        lblFilename.Text = ""
    End Sub

    Private Sub lnkStatus_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkStatus.LinkClicked
        ' Shows the stored failure message. The link is visible only in the Failed state.
        MessageBox.Show($"Export Failed:{Environment.NewLine}{Environment.NewLine}{_error}", My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
    End Sub

    Private Sub lblFilename_MouseDown(sender As Object, e As MouseEventArgs) Handles lblFilename.MouseDown
        If e.Button = MouseButtons.Right Then
            ShowContextMenu(lblFilename.PointToScreen(e.Location))
        End If
    End Sub

    ''' <summary>
    ''' The setup runs on a thread-pool thread, so UI access must go through Invoke, as the Status
    ''' setter does.
    ''' </summary>
    Async Function RunQuickExport() As Task
        Await Task.Run(
        Sub()

            Try
                Status = StatusEnum.Exporting

                ' The single stored range is wrapped in a list for GetAudioSegments, which also
                ' receives _totalDuration.
                Dim items = GetAudioSegments(Me.Log, New List(Of CompilationTimeRange) From {Me._item}, _totalDuration)
                _compiler.UsePreviewAudio = My.Settings.PreviewEnabledExport
                _compiler.LogInfo = Me.Log
                _compiler.OutputFilename = _outputFilename
                ' GetTempFileName creates a file, for example "tmpX.tmp". The compiler then uses
                ' "tmpX.tmp.wav" and "tmpX.tmp.wav.wav", and all three are tracked.
                _compiler.TempFilename = My.Computer.FileSystem.GetTempFileName()
                _TempFiles.Add(_compiler.TempFilename)
                _compiler.TempFilename &= ".wav"
                _TempFiles.Add(_compiler.TempFilename)
                _compiler.TempWavFilename = _compiler.TempFilename & ".wav"
                _TempFiles.Add(_compiler.TempWavFilename)

                ' CreateFilename already appends the extension, so this only adds it when the
                ' output name was set some other way.
                If Not _compiler.OutputFilename.EndsWith(DestinationFormat.Extension) Then _compiler.OutputFilename &= DestinationFormat.Extension
                _compiler.OutputFormat = DestinationFormat

                ' On an initialisation failure, Completed is raised here and the compiler never
                ' runs, so ExportCompleted won't follow.
                If Not _compiler.Initialise(DestinationFormat.Frequency, DestinationFormat.Channels) Then
                    _error = "Compiler failed to initialise"
                    BRDebug.Append(_error, DebugMode.Normal, DebugIndent.None)
                    Status = StatusEnum.Failed
                    RaiseCompletedEvent(CompletionReasonEnum.Failed)
                    Return
                End If

                _compiler.Items = items
                _compiler.Run()
            Catch ex As Exception
                _error = ex.Message
                Status = StatusEnum.Failed
                RaiseCompletedEvent(CompletionReasonEnum.Failed)
            End Try

        End Sub)
    End Function

End Class
