Imports System.IO

''' <summary>
''' The Listen Again button: 006 writes a scratch configuration of the open log and the selection, and starts 001 with it.
''' </summary>
<Collection("Playback")>
Public Class ListenAgainTests
    Implements IClassFixture(Of PlaybackLog)

    Private ReadOnly mLog As PlaybackLog

    Public Sub New(log As PlaybackLog)
        mLog = log
    End Sub

    <Fact>
    Public Async Function ListenAgainReadsPlaybacksScratchFile() As Task
        Dim before = Directory.GetFiles(Path.GetTempPath, "*.la5")
        Await mLog.OnUi(Async Function()
            Dim view = mLog.NewView()
            Await mLog.OpenAsync(view)
            view.Selection.SetSelection(TimeSpan.FromHours(9), TimeSpan.FromHours(10))
            view.ListenAgainCommand.Execute()
        End Function)
        Dim scratch = Assert.Single(Directory.GetFiles(Path.GetTempPath, "*.la5").Except(before))
        ' 001 deletes Playback's scratch file once it has read it without error.
        Dim waited = Stopwatch.StartNew
        While File.Exists(scratch) AndAlso waited.ElapsedMilliseconds < 60000
            Await Task.Delay(200)
        End While
        Process.Start("pkill", "-f " & scratch).WaitForExit()
        Assert.False(File.Exists(scratch))
    End Function
End Class
