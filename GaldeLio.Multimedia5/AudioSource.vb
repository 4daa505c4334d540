Imports System.IO
Imports PSqAUDIOFILE2Lib

Namespace Multimedia5

  ''' <summary>
  ''' Reads any audio file as interleaved 16-bit samples at its own rate: WAV, IMA ADPCM WAV, MP3 and MP2
  ''' through AudioFile2, anything else (WMA, AAC...) first decoded to a temporary WAV by ffmpeg.
  ''' </summary>
  Friend Class AudioSource
    Implements IDisposable

    Private ReadOnly mFile As New AudioFile2
    Private mTempFile As String

    Public ReadOnly Property Rate As Integer
      Get
        Return mFile.Frequency
      End Get
    End Property

    Public ReadOnly Property Channels As Integer
      Get
        Return mFile.nChannels
      End Get
    End Property

    ''' <summary>Length in frames.</summary>
    Public ReadOnly Property Frames As Long
      Get
        Return CLng(mFile.Duration) * Rate \ 1000
      End Get
    End Property

    ''' <summary>Opens the file; throws when it can't be read.</summary>
    Public Sub New(path As String)
      Try
        mFile.OpenFile(path, FormatTypeConstants.DEFAULT, FlagOpen.READ)
        If mFile.FormatTag <> 0 Then Return
      Catch ex As Runtime.InteropServices.COMException When File.Exists(path)
      End Try
      mTempFile = IO.Path.GetTempFileName()
      Dim psi As New ProcessStartInfo("ffmpeg", "-nostdin -v error -y -i """ & path & """ -vn -acodec pcm_s16le -f wav """ & mTempFile & """") With {
        .UseShellExecute = False, .CreateNoWindow = True}
      Using p = Process.Start(psi)
        p.WaitForExit()
        If p.ExitCode <> 0 Then
          Dispose()
          Throw New InvalidDataException("Could not decode " & path)
        End If
      End Using
      mFile.OpenFile(mTempFile, FormatTypeConstants.DEFAULT, FlagOpen.READ)
    End Sub

    Public Function Read(frames As Integer) As Short()
      Return DirectCast(mFile.ReadFile(frames), Short())
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
      mFile.CloseFile()
      If mTempFile IsNot Nothing Then File.Delete(mTempFile)
      mTempFile = Nothing
    End Sub
  End Class
End Namespace
