Imports System.IO
Imports System.Windows.Forms
Imports GaldeLio.My

''' <summary>
''' 006's exports on a log over the SQL Server stand-in: the dialog frmCompilation, opened as Export Selection and
''' Compile open it, and a quick export item. The ranges go through GetAudioSegments and 005's LoggingCompiler, and
''' through the converter when the format isn't the compiler's own. The windows run on the views' thread.
''' </summary>
<Collection("Playback")>
Public Class ExportTests
    Implements IClassFixture(Of ExportLog)

    Private ReadOnly mLog As ExportLog

    Public Sub New(log As ExportLog)
        mLog = log
    End Sub

    ''' <summary>
    ''' Minutes count from 10:00 UTC on the log's day, so Range(2.5, 12.5) is 10:02:30 to 10:12:30,
    ''' inside the six five-minute segments.
    ''' </summary>
    Private Function Range(fromMinute As Double, toMinute As Double) As CompilationTimeRange
        Return New CompilationTimeRange With {.StartTime = mLog.At(fromMinute), .EndTime = mLog.At(toMinute)}
    End Function

    ''' <summary>
    ''' The dialog reads these shared defaults; the format is stored as its ToString text.
    ''' </summary>
    Private Sub UseSettings(format As LoggingAudioFormat, filenameFormat As String)
        MySettings.Default.DefaultCompilationFormat = format.ToString
        MySettings.Default.DefaultExportFilenameFormat = filenameFormat
        ' Every test expects its output to appear in this folder.
        MySettings.Default.LastCompilationPath = mLog.ExportFolder
    End Sub

    ''' <summary>
    ''' Opens the dialog with the ranges, presses OK as the user does once it shows (and Cancel once the compilation
    ''' has begun), and gives how it closed and the message boxes it showed.
    ''' </summary>
    Private Async Function RunDialog(ranges As List(Of CompilationTimeRange), exporting As Boolean, Optional cancel As Boolean = False) As Task(Of (Result As DialogResult, Messages As List(Of String)))
        Dim messages As New List(Of String)
        Dim result As DialogResult
        ' The dialog and its timer must be created and shown on the views' UI thread, and OnUi
        ' runs the function there.
        Await PlaybackLog.OnUi(Function()
                                   Using dialog As New frmCompilation, timer As New Timer With {.Interval = 50}
                                       dialog.IsExporting = exporting
                                       dialog.View = PlaybackLog.NewView()
                                       dialog.CompilationTimeRanges = ranges
                                       dialog.LogInfo = mLog.Info
                                       Dim clicked As Boolean
                                       ' The timer ticks inside ShowDialog's modal loop. If a
                                       ' message box was collected on an earlier tick and OK is
                                       ' enabled again, the run failed, and Abort closes the
                                       ' dialog so it doesn't wait forever. Cancel is pressed only
                                       ' once progress has moved.
                                       AddHandler timer.Tick, Sub()
                                                                  If messages.Count > 0 AndAlso dialog.cmdOK.Enabled Then
                                                                      dialog.DialogResult = DialogResult.Abort
                                                                  ElseIf Not clicked Then
                                                                      clicked = True
                                                                      dialog.cmdOK.PerformClick()
                                                                  ElseIf cancel AndAlso dialog.pbProgress.Value > 0 AndAlso dialog.cmdCancel.Enabled Then
                                                                      dialog.cmdCancel.PerformClick()
                                                                  End If
                                                                  ' Closing the boxes on every tick keeps them from
                                                                  ' blocking the loop, and their texts are kept for
                                                                  ' the failure message.
                                                                  messages.AddRange(ExportLog.CloseMessageBoxes())
                                                              End Sub
                                       timer.Start()
                                       result = dialog.ShowDialog()
                                   End Using
                                   ' All the work happens inside ShowDialog, so there is nothing
                                   ' left to await.
                                   Return Task.CompletedTask
                               End Function)
        Return (result, messages)
    End Function

    <Fact>
    Public Async Function ExportsTenMinutesOfTheSelectionToAWavFileNamedAfterTheLogAndTimes() As Task
        ' %LN is the log name, and the %S… and %E… parts are the start and end in local time,
        ' giving Export-yyyyMMddHHmmss-yyyyMMddHHmmss.wav.
        UseSettings(LoggingAudioFormat.Default, "%LN-%SYYYY%SMM%SDD%SHH%Smm%Sss-%EYYYY%EMM%EDD%EHH%Emm%Ess")
        Dim selection = Range(2.5, 12.5)
        Dim run = Await RunDialog(New List(Of CompilationTimeRange) From {selection}, True)
        ' The collected message texts become the failure message, so a failing run shows why.
        Assert.True(run.Result = DialogResult.OK, String.Join(" / ", run.Messages))
        Dim file = Path.Combine(mLog.ExportFolder, $"Export-{selection.StartTime.ToLocalTime:yyyyMMddHHmmss}-{selection.EndTime.ToLocalTime:yyyyMMddHHmmss}.wav")
        ' 12.5 − 2.5 = 10 minutes = 600 s, checked to one decimal place.
        Assert.Equal(600, ExportLog.Duration(file).TotalSeconds, 1)
        ' Exporting must leave the chosen folder as the last compilation path.
        Assert.Equal(mLog.ExportFolder, MySettings.Default.LastCompilationPath)
    End Function

    <Fact>
    Public Async Function ExportsTenMinutesToMp3ThroughTheConverter() As Task
        ' The first MP3 format offered, so the compiler's output goes through the converter; "ten
        ' minutes" gets the .mp3 extension.
        UseSettings(LoggingAudioFormat.GetAvailableFormats(LoggingAudioFormat.FileFormat.MP3).First, "ten minutes")
        Dim run = Await RunDialog(New List(Of CompilationTimeRange) From {Range(5, 15)}, True)
        Assert.True(run.Result = DialogResult.OK, String.Join(" / ", run.Messages))
        ' Precision 0: the length must round to 600 whole seconds.
        Assert.Equal(600, ExportLog.Duration(Path.Combine(mLog.ExportFolder, "ten minutes.mp3")).TotalSeconds, 0)
    End Function

    <Fact>
    Public Async Function ACompilationOfThreeRangesHasTheirSummedLength() As Task
        UseSettings(LoggingAudioFormat.Default, "three ranges")
        ' A Compile (exporting False) of 1 + 2 + 3 minutes gives a 360 s file, and an HTML report
        ' beside it lists each range's length.
        Dim run = Await RunDialog(New List(Of CompilationTimeRange) From {Range(0, 1), Range(6, 8), Range(20, 23)}, False)
        Assert.True(run.Result = DialogResult.OK, String.Join(" / ", run.Messages))
        Assert.Equal(360, ExportLog.Duration(Path.Combine(mLog.ExportFolder, "three ranges.wav")).TotalSeconds, 1)
        Dim report = File.ReadAllText(Path.Combine(mLog.ExportFolder, "three ranges.html"))
        Assert.Contains("three ranges.wav", report)
        For Each length In {"00:01:00", "00:02:00", "00:03:00"}
            ' Each length is matched between > and <, so it has to be a whole cell's text and not
            ' part of a longer time.
            Assert.Contains($">{length}<", report)
        Next
    End Function

    <Fact>
    Public Async Function CancelStopsTheExportAndLeavesNoFile() As Task
        UseSettings(LoggingAudioFormat.Default, "cancelled")
        ' The whole 30-minute log, which runs long enough for the timer to see progress and press
        ' Cancel partway through.
        Dim run = Await RunDialog(New List(Of CompilationTimeRange) From {Range(0, 30)}, True, cancel:=True)
        Assert.Equal(DialogResult.Cancel, run.Result)
        ' A cancel must show no message box.
        Assert.Empty(run.Messages)
        Assert.False(File.Exists(Path.Combine(mLog.ExportFolder, "cancelled.wav")))
    End Function

    <Fact>
    Public Async Function AQuickExportWritesItsRangeAndCompletes() As Task
        ' Runs on the UI thread because QuickExportItem is a control; CreateControl gives it a
        ' handle before it is used.
        Await PlaybackLog.OnUi(Async Function()
                                   Using item As New QuickExportItem With {.Log = mLog.Info, .DestinationDirectory = mLog.ExportFolder, .DestinationFormat = LoggingAudioFormat.Default}
                                       item.CreateControl()
                                       Dim completed As New TaskCompletionSource(Of QuickExportItem.CompletionReasonEnum)
                                       ' TrySetResult keeps the first completion reason and
                                       ' ignores any later one.
                                       AddHandler item.Completed, Sub(sender, e) completed.TrySetResult(e.Reason)
                                       item.AddItem(Range(1, 4))
                                       ' Adding a range only queues it; RunQuickExport does the
                                       ' work.
                                       Assert.Equal(QuickExportItem.StatusEnum.Queued, item.Status)
                                       Await item.RunQuickExport()
                                       Assert.Equal(QuickExportItem.CompletionReasonEnum.Succeeded, Await completed.Task)
                                       Assert.Equal(QuickExportItem.StatusEnum.Completed, item.Status)
                                       ' Range(1, 4) is 3 minutes, so the file at OutputFilename
                                       ' must hold 180 s.
                                       Assert.Equal(180, ExportLog.Duration(item.OutputFilename).TotalSeconds, 1)
                                   End Using
                               End Function)
    End Function

End Class
