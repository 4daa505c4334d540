Imports System.IO
Imports System.Windows.Forms
Imports GaldeLio.My

''' <summary>
''' 006's export dialog frmCompilation, opened as Export Selection and Compile open it, on a log over the SQL Server
''' stand-in: the ranges go through GetAudioSegments and 005's LoggingCompiler into the chosen folder and format.
''' </summary>
<Collection("006 settings")>
Public Class ExportTests
    Implements IClassFixture(Of ExportLog)

    Private ReadOnly mLog As ExportLog

    Public Sub New(log As ExportLog)
        mLog = log
    End Sub

    Private Function Range(fromMinute As Double, toMinute As Double) As CompilationTimeRange
        Return New CompilationTimeRange With {.StartTime = mLog.At(fromMinute), .EndTime = mLog.At(toMinute)}
    End Function

    ''' <summary>
    ''' Opens the dialog with the ranges, presses OK as the user does once it shows (and Cancel once the compilation
    ''' has begun), and gives how it closed and the message boxes it showed.
    ''' </summary>
    Private Function RunDialog(ranges As List(Of CompilationTimeRange), exporting As Boolean, Optional cancel As Boolean = False) As (Result As DialogResult, Messages As List(Of String))
        Dim messages As New List(Of String)
        ' As in the program, what the dialog awaits comes back to its own thread.
        Dim previous = Threading.SynchronizationContext.Current
        Threading.SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext)
        Using dialog As New frmCompilation, timer As New Timer With {.Interval = 50}
            dialog.IsExporting = exporting
            dialog.View = New UIViewModel
            dialog.CompilationTimeRanges = ranges
            dialog.LogInfo = mLog.Info
            Dim clicked As Boolean
            AddHandler timer.Tick, Sub()
                                       If messages.Count > 0 AndAlso dialog.cmdOK.Enabled Then
                                           dialog.DialogResult = DialogResult.Abort
                                       ElseIf Not clicked Then
                                           clicked = True
                                           dialog.cmdOK.PerformClick()
                                       ElseIf cancel AndAlso dialog.pbProgress.Value > 0 AndAlso dialog.cmdCancel.Enabled Then
                                           dialog.cmdCancel.PerformClick()
                                       End If
                                       messages.AddRange(ExportLog.CloseMessageBoxes())
                                   End Sub
            timer.Start()
            Try
                Return (dialog.ShowDialog(), messages)
            Finally
                Threading.SynchronizationContext.SetSynchronizationContext(previous)
            End Try
        End Using
    End Function

    <Fact>
    Public Sub ExportsTenMinutesOfTheSelectionToAWavFileNamedAfterTheLogAndTimes()
        MySettings.Default.DefaultCompilationFormat = LoggingAudioFormat.Default.ToString
        MySettings.Default.DefaultExportFilenameFormat = "%LN-%SYYYY%SMM%SDD%SHH%Smm%Sss-%EYYYY%EMM%EDD%EHH%Emm%Ess"
        MySettings.Default.LastCompilationPath = mLog.ExportFolder
        Dim selection = Range(2.5, 12.5)
        Dim run = RunDialog(New List(Of CompilationTimeRange) From {selection}, True)
        Assert.True(run.Result = DialogResult.OK, String.Join(" / ", run.Messages))
        Dim file = Path.Combine(mLog.ExportFolder, $"Export-{selection.StartTime.ToLocalTime:yyyyMMddHHmmss}-{selection.EndTime.ToLocalTime:yyyyMMddHHmmss}.wav")
        Assert.Equal(600, ExportLog.Duration(file).TotalSeconds, 1)
        Assert.Equal(mLog.ExportFolder, MySettings.Default.LastCompilationPath)
    End Sub

    <Fact>
    Public Sub ACompilationOfThreeRangesHasTheirSummedLength()
        MySettings.Default.DefaultCompilationFormat = LoggingAudioFormat.Default.ToString
        MySettings.Default.DefaultExportFilenameFormat = "three ranges"
        MySettings.Default.LastCompilationPath = mLog.ExportFolder
        Dim run = RunDialog(New List(Of CompilationTimeRange) From {Range(0, 1), Range(6, 8), Range(20, 23)}, False)
        Assert.True(run.Result = DialogResult.OK, String.Join(" / ", run.Messages))
        Assert.Equal(360, ExportLog.Duration(Path.Combine(mLog.ExportFolder, "three ranges.wav")).TotalSeconds, 1)
    End Sub

    <Fact>
    Public Sub CancelStopsTheExportAndLeavesNoFile()
        MySettings.Default.DefaultCompilationFormat = LoggingAudioFormat.Default.ToString
        MySettings.Default.DefaultExportFilenameFormat = "cancelled"
        MySettings.Default.LastCompilationPath = mLog.ExportFolder
        Dim run = RunDialog(New List(Of CompilationTimeRange) From {Range(0, 30)}, True, cancel:=True)
        Assert.Equal(DialogResult.Cancel, run.Result)
        Assert.Empty(run.Messages)
        Assert.False(File.Exists(Path.Combine(mLog.ExportFolder, "cancelled.wav")))
    End Sub

End Class
