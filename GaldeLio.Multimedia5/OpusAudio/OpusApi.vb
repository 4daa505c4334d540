Imports System.IO
Imports Concentus.Structs

Namespace OpusAudio

  ''' <summary>The stream header of an open Opus file.</summary>
  Public Class OpusApiHeader
    Public Property ChannelCount As Integer
  End Class

  ''' <summary>
  ''' Handle-based access to Ogg Opus files (RFC 7845): CreateApi gives a handle for the other calls.
  ''' Audio comes out as interleaved 16-bit PCM at 48 kHz in the file's channel count; counts and
  ''' positions are in sample frames (samples per channel).
  ''' </summary>
  Public NotInheritable Class OpusApi

    Public Enum OpusErrorCodeEnum
      NoError = 0
      InvalidHandle = -1
      FileNotFound = -2
      InvalidFile = -3
      NotOpen = -4
      DecodeError = -5
    End Enum

    Private Shared ReadOnly mFiles As New Dictionary(Of Integer, OggOpusReader)
    Private Shared mNextHandle As Integer

    Private Sub New()
    End Sub

    Public Shared Function CreateApi() As Integer
      SyncLock mFiles
        mNextHandle += 1
        mFiles(mNextHandle) = Nothing
        Return mNextHandle
      End SyncLock
    End Function

    Public Shared Function DestroyApi(api As Integer) As Integer
      CloseFile(api)
      SyncLock mFiles
        Return If(mFiles.Remove(api), OpusErrorCodeEnum.NoError, OpusErrorCodeEnum.InvalidHandle)
      End SyncLock
    End Function

    Public Shared Function OpenFile(api As Integer, path As String) As Integer
      If Not mFiles.ContainsKey(api) Then Return OpusErrorCodeEnum.InvalidHandle
      CloseFile(api)
      If Not File.Exists(path) Then Return OpusErrorCodeEnum.FileNotFound
      Try
        mFiles(api) = New OggOpusReader(path)
      Catch ex As InvalidDataException
        Return OpusErrorCodeEnum.InvalidFile
      End Try
      Return OpusErrorCodeEnum.NoError
    End Function

    Public Shared Function CloseFile(api As Integer) As Integer
      Dim reader As OggOpusReader = Nothing
      If Not mFiles.TryGetValue(api, reader) Then Return OpusErrorCodeEnum.InvalidHandle
      reader?.Dispose()
      mFiles(api) = Nothing
      Return OpusErrorCodeEnum.NoError
    End Function

    Public Shared Function GetHeader(api As Integer, ByRef header As OpusApiHeader) As Integer
      Dim reader As OggOpusReader = Nothing
      Dim result = GetReader(api, reader)
      If result = OpusErrorCodeEnum.NoError Then header = New OpusApiHeader With {.ChannelCount = reader.Channels}
      Return result
    End Function

    ''' <summary>The average bit rate of the audio packets, in kbit/s.</summary>
    Public Shared Function GetBitRate(api As Integer, ByRef kbps As Integer) As Integer
      Dim reader As OggOpusReader = Nothing
      Dim result = GetReader(api, reader)
      If result = OpusErrorCodeEnum.NoError Then kbps = reader.BitRateKbps
      Return result
    End Function

    Public Shared Function GetSampleCount(api As Integer, ByRef sampleCount As Long) As Integer
      Dim reader As OggOpusReader = Nothing
      Dim result = GetReader(api, reader)
      If result = OpusErrorCodeEnum.NoError Then sampleCount = reader.SampleCount
      Return result
    End Function

    ''' <summary>
    ''' Decodes up to bufferLength samples (whole frames) into buffer. Returns the frames read, 0 at the
    ''' end of the file, or a negative OpusErrorCodeEnum.
    ''' </summary>
    Public Shared Function ReadFile(api As Integer, buffer As Short(), bufferLength As Integer, ByRef channels As Integer) As Integer
      Dim reader As OggOpusReader = Nothing
      Dim result = GetReader(api, reader)
      If result <> OpusErrorCodeEnum.NoError Then Return result
      channels = reader.Channels
      Try
        Return reader.Read(buffer, Math.Min(bufferLength, buffer.Length) \ reader.Channels)
      Catch ex As Exception When TypeOf ex Is InvalidDataException OrElse TypeOf ex Is Concentus.OpusException
        Return OpusErrorCodeEnum.DecodeError
      End Try
    End Function

    ''' <summary>Moves to the given frame from the start.</summary>
    Public Shared Function SeekFile(api As Integer, pcmSamples As Long) As Integer
      Dim reader As OggOpusReader = Nothing
      Dim result = GetReader(api, reader)
      If result = OpusErrorCodeEnum.NoError Then reader.Seek(pcmSamples)
      Return result
    End Function

    Private Shared Function GetReader(api As Integer, ByRef reader As OggOpusReader) As OpusErrorCodeEnum
      If Not mFiles.TryGetValue(api, reader) Then Return OpusErrorCodeEnum.InvalidHandle
      Return If(reader Is Nothing, OpusErrorCodeEnum.NotOpen, OpusErrorCodeEnum.NoError)
    End Function
  End Class

  ''' <summary>
  ''' Reads an Ogg Opus file: the pages are indexed when it opens, packets are decoded with Concentus,
  ''' the pre-skip is dropped and the end is trimmed to the last granule position.
  ''' </summary>
  Friend Class OggOpusReader
    Implements IDisposable

    Private Const PreRoll As Long = 3840 ' 80 ms, RFC 7845 §4.6

    Private Structure PageInfo
      Public Offset As Long
      Public Granule As Long
      Public Continued As Boolean
    End Structure

    Private ReadOnly mStream As FileStream
    Private ReadOnly mPages As New List(Of PageInfo)
    Private ReadOnly mFirstAudioPage As Integer
    Private ReadOnly mPreSkip As Integer
    Private ReadOnly mEndGranule As Long
    Private mDecoder As OpusDecoder
    ' Reading state
    Private mPageIndex As Integer
    Private mGranule As Long
    Private mDiscardUntil As Long
    Private mPartial As New MemoryStream
    Private mPackets As New Queue(Of Byte())
    Private mPcm As Short() = New Short(5760 * 2 - 1) {}
    Private mPending As Short() = New Short() {}
    Private mPendingStart As Integer

    Public ReadOnly Property Channels As Integer
    Public ReadOnly Property BitRateKbps As Integer

    Public ReadOnly Property SampleCount As Long
      Get
        Return Math.Max(0, mEndGranule - mPreSkip)
      End Get
    End Property

    Public Sub New(path As String)
      mStream = New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
      Try
        ' Index every page: its offset, the granule position where it ends and whether it continues a packet.
        Dim audioBytes As Long
        Dim header(26) As Byte
        Dim pos As Long = 0
        Do While pos + 27 <= mStream.Length
          mStream.Position = pos
          ReadExactly(header, 27)
          If header(0) <> AscW("O"c) OrElse header(1) <> AscW("g"c) OrElse header(2) <> AscW("g"c) OrElse header(3) <> AscW("S"c) Then Exit Do
          Dim segments(header(26) - 1) As Byte
          ReadExactly(segments, segments.Length)
          Dim bodySize = segments.Sum(Function(b) CInt(b))
          mPages.Add(New PageInfo With {.Offset = pos, .Granule = BitConverter.ToInt64(header, 6), .Continued = (header(5) And 1) <> 0})
          If mPages.Count > 2 Then audioBytes += bodySize
          pos += 27 + segments.Length + bodySize
        Loop
        If mPages.Count < 2 Then Throw New InvalidDataException("Not an Ogg file")

        ' OpusHead is alone on the first page; OpusTags follows (possibly over several pages).
        Dim head = ReadPagePackets(0)
        If head.Count = 0 OrElse head(0).Length < 19 OrElse Text.Encoding.ASCII.GetString(head(0), 0, 8) <> "OpusHead" Then
          Throw New InvalidDataException("Not an Opus stream")
        End If
        _Channels = head(0)(9)
        mPreSkip = BitConverter.ToUInt16(head(0), 10)
        If _Channels < 1 OrElse _Channels > 2 Then Throw New InvalidDataException("Only mono and stereo Opus files are read")
        mFirstAudioPage = 2
        Do While mFirstAudioPage < mPages.Count AndAlso mPages(mFirstAudioPage).Continued
          mFirstAudioPage += 1
        Loop
        For i = mPages.Count - 1 To 0 Step -1
          If mPages(i).Granule >= 0 Then
            mEndGranule = mPages(i).Granule
            Exit For
          End If
        Next
        If SampleCount > 0 Then _BitRateKbps = CInt(audioBytes * 8 * 48000 / SampleCount / 1000)
        mDecoder = New OpusDecoder(48000, Channels)
        StartAt(mFirstAudioPage, 0, mPreSkip)
      Catch
        mStream.Dispose()
        Throw
      End Try
    End Sub

    Private Sub ReadExactly(buffer As Byte(), count As Integer)
      Dim n = 0
      Do While n < count
        Dim r = mStream.Read(buffer, n, count - n)
        If r <= 0 Then Throw New InvalidDataException("Truncated Ogg page")
        n += r
      Loop
    End Sub

    ''' <summary>Returns the packets that end on the page (a packet continued from an earlier page is joined to mPartial).</summary>
    Private Function ReadPagePackets(index As Integer) As List(Of Byte())
      Dim header(26) As Byte
      mStream.Position = mPages(index).Offset
      ReadExactly(header, 27)
      Dim segments(header(26) - 1) As Byte
      ReadExactly(segments, segments.Length)
      Dim result As New List(Of Byte())
      For Each size In segments
        Dim data(size - 1) As Byte
        ReadExactly(data, size)
        mPartial.Write(data, 0, size)
        If size < 255 Then
          result.Add(mPartial.ToArray())
          mPartial.SetLength(0)
        End If
      Next
      Return result
    End Function

    Private Sub StartAt(pageIndex As Integer, granule As Long, discardUntil As Long)
      mPageIndex = pageIndex
      mGranule = granule
      mDiscardUntil = discardUntil
      mPartial.SetLength(0)
      mPackets.Clear()
      mPending = New Short() {}
      mPendingStart = 0
      mDecoder.ResetState()
    End Sub

    ''' <summary>Fills buffer with up to maxFrames frames; returns the frames given, 0 at the end.</summary>
    Public Function Read(buffer As Short(), maxFrames As Integer) As Integer
      Dim got = 0
      Do While got < maxFrames
        If mPendingStart >= mPending.Length AndAlso Not DecodeNext() Then Exit Do
        Dim take = Math.Min(maxFrames - got, (mPending.Length - mPendingStart) \ Channels)
        Array.Copy(mPending, mPendingStart, buffer, got * Channels, take * Channels)
        mPendingStart += take * Channels
        got += take
      Loop
      Return got
    End Function

    ''' <summary>Decodes the next packet into mPending, keeping only the part between the discard point and the end.</summary>
    Private Function DecodeNext() As Boolean
      Do
        Do While mPackets.Count = 0
          If mPageIndex >= mPages.Count OrElse mGranule >= mEndGranule Then Return False
          For Each p In ReadPagePackets(mPageIndex)
            mPackets.Enqueue(p)
          Next
          mPageIndex += 1
        Loop
        Dim packet = mPackets.Dequeue()
        If packet.Length = 0 Then Continue Do
        Dim frames = mDecoder.Decode(packet, 0, packet.Length, mPcm, 0, 5760, False)
        Dim first = Math.Max(mGranule, mDiscardUntil)
        Dim last = Math.Min(mGranule + frames, mEndGranule)
        If last > first Then
          mPending = New Short(CInt(last - first) * Channels - 1) {}
          Array.Copy(mPcm, CInt(first - mGranule) * Channels, mPending, 0, mPending.Length)
          mPendingStart = 0
          mGranule += frames
          Return True
        End If
        mGranule += frames
      Loop
    End Function

    ''' <summary>
    ''' Moves to a frame: decoding starts on the last page that begins a packet at least 80 ms before
    ''' it, and what comes before the frame is dropped.
    ''' </summary>
    Public Sub Seek(frame As Long)
      Dim target = Math.Max(0, Math.Min(frame, SampleCount)) + mPreSkip
      Dim start = mFirstAudioPage
      Dim startGranule As Long = 0
      For i = mFirstAudioPage + 1 To mPages.Count - 1
        Dim before = mPages(i - 1).Granule
        If before < 0 OrElse mPages(i).Continued Then Continue For
        If before > target - PreRoll Then Exit For
        start = i
        startGranule = before
      Next
      StartAt(start, startGranule, target)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
      mStream.Dispose()
    End Sub
  End Class
End Namespace
