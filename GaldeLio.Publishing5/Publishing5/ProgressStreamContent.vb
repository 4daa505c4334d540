Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers

Namespace Publishing5
  ''' <summary>
  ''' Streams a file as HTTP content, setting the caption and the percentage sent on a ProgressClass
  ''' as it goes. Disposing the content closes the file.
  ''' </summary>
  Public Class ProgressStreamContent
    Inherits HttpContent

    ''' <summary>
    ''' Each read takes at most 64 KiB, so a 200,000-byte file is written in four pieces, the last
    ''' one 3,392 bytes.
    ''' </summary>
    Private Const BUFFER_SIZE As Integer = 65536

    Private ReadOnly mFile As FileStream
    Private ReadOnly mProgress As ProgressClass
    Private ReadOnly mCaption As String

    Public Sub New(fileName As String, progress As ProgressClass, caption As String)
      ' The file stays open from here until Dispose. FileShare.Read lets other readers open it
      ' meanwhile.
      mFile = New FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.Read)
      mProgress = progress
      mCaption = caption
      Headers.ContentType = New MediaTypeHeaderValue("application/octet-stream")
    End Sub

    Protected Overrides Async Function SerializeToStreamAsync(stream As IO.Stream, context As TransportContext) As Task
      Dim buffer(BUFFER_SIZE - 1) As Byte
      Dim total As Long = mFile.Length
      Dim sent As Long = 0

      If mProgress IsNot Nothing Then
        mProgress.CurrentActionCaption = mCaption
        mProgress.CurrentActionProgress = 0
      End If

      ' Rewinding lets the same content be serialised again from its start.
      mFile.Position = 0
      Do
        Dim count = Await mFile.ReadAsync(buffer, 0, buffer.Length)
        If count = 0 Then Exit Do
        Await stream.WriteAsync(buffer, 0, count)
        sent += count
        ' Long arithmetic keeps 100 * sent from overflowing, and integer division rounds down:
        ' 65,536 of 200,000 bytes gives 32. An empty file skips the update to avoid dividing by
        ' zero, so its progress stays at 0.
        If mProgress IsNot Nothing AndAlso total > 0 Then mProgress.CurrentActionProgress = CInt(100 * sent \ total)
      Loop
    End Function

    ''' <summary>
    ''' A known length lets HttpClient send a Content-Length header rather than use chunked
    ''' transfer.
    ''' </summary>
    Protected Overrides Function TryComputeLength(ByRef length As Long) As Boolean
      length = mFile.Length
      Return True
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
      If disposing Then mFile.Dispose()
      MyBase.Dispose(disposing)
    End Sub

  End Class
End Namespace
