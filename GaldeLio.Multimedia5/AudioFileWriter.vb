Imports System.IO
Imports System.Runtime.InteropServices

Namespace Multimedia5

  ''' <summary>
  ''' Writes interleaved 16-bit samples as a PCM WAV, an IMA ADPCM WAV or an MP3 file (MP3 through
  ''' the system's LAME library).
  ''' </summary>
  Friend Class AudioFileWriter
    Implements IDisposable

    Private ReadOnly mStream As FileStream
    Private ReadOnly mFormat As AudioFormat
    Private ReadOnly mRate As Integer
    Private ReadOnly mChannels As Integer
    Private mDataBytes As Long
    Private mFrames As Long
    ' IMA ADPCM
    Private mBlockAlign As Integer
    Private mSamplesPerBlock As Integer
    Private mBlock As New List(Of Short)
    Private mPredictor(1) As Integer
    Private mIndex(1) As Integer
    ' MP3
    Private mLame As IntPtr

    ''' <summary>True when the format is one this writer makes.</summary>
    Public Shared Function CanWrite(format As AudioFormat) As Boolean
      If format.FormatType = AudioFormat.FormatTypeEnum.Mpeg Then Return True
      Return format.FormatType = AudioFormat.FormatTypeEnum.Wfx AndAlso
        (format.WavFormatTag = AudioFormat.WavFormatTagsEnum.WAVE_FORMAT_PCM OrElse format.WavFormatTag = AudioFormat.WavFormatTagsEnum.WAVE_FORMAT_IMA_ADPCM)
    End Function

    Public Sub New(path As String, format As AudioFormat, rate As Integer, channels As Integer)
      mFormat = format
      mRate = rate
      mChannels = channels
      If IsMpeg Then
        mLame = Lame.lame_init()
        If mLame = IntPtr.Zero Then Throw New InvalidOperationException("The MP3 encoder could not start")
        Lame.lame_set_in_samplerate(mLame, rate)
        Lame.lame_set_out_samplerate(mLame, rate)
        Lame.lame_set_num_channels(mLame, channels)
        Lame.lame_set_mode(mLame, If(channels = 1, 3, 1))
        Lame.lame_set_brate(mLame, If(format.BitRate > 0, CInt(format.BitRate), 128))
        Lame.lame_set_bWriteVbrTag(mLame, 0)
        If Lame.lame_init_params(mLame) < 0 Then
          Lame.lame_close(mLame)
          Throw New InvalidOperationException("The MP3 encoder does not take this format")
        End If
      End If
      mStream = New FileStream(path, FileMode.Create, FileAccess.Write)
      If IsAdpcm Then
        mBlockAlign = 256 * channels * Math.Max(1, rate \ 11025)
        mSamplesPerBlock = (mBlockAlign - 4 * channels) * 2 \ channels + 1
      End If
      If Not IsMpeg Then WriteWavHeader()
    End Sub

    Private ReadOnly Property IsMpeg As Boolean
      Get
        Return mFormat.FormatType = AudioFormat.FormatTypeEnum.Mpeg
      End Get
    End Property

    Private ReadOnly Property IsAdpcm As Boolean
      Get
        Return Not IsMpeg AndAlso mFormat.WavFormatTag = AudioFormat.WavFormatTagsEnum.WAVE_FORMAT_IMA_ADPCM
      End Get
    End Property

    Public Sub Write(samples As Short(), count As Integer)
      If count <= 0 Then Return
      mFrames += count \ mChannels
      If IsMpeg Then
        Dim frames = count \ mChannels
        Dim out(CInt(1.25 * frames) + 7200 - 1) As Byte
        Dim n = If(mChannels = 1,
          Lame.lame_encode_buffer(mLame, samples, samples, frames, out, out.Length),
          Lame.lame_encode_buffer_interleaved(mLame, samples, frames, out, out.Length))
        If n < 0 Then Throw New IOException("MP3 encoding failed: " & n)
        mStream.Write(out, 0, n)
      ElseIf IsAdpcm Then
        For i = 0 To count - 1
          mBlock.Add(samples(i))
          If mBlock.Count = mSamplesPerBlock * mChannels Then WriteAdpcmBlock()
        Next
      Else
        Dim bytes(count * 2 - 1) As Byte
        Buffer.BlockCopy(samples, 0, bytes, 0, bytes.Length)
        mStream.Write(bytes, 0, bytes.Length)
        mDataBytes += bytes.Length
      End If
    End Sub

    Private Sub WriteWavHeader()
      Dim w As New BinaryWriter(mStream, Text.Encoding.ASCII, True)
      Dim dataSize = CUInt(Math.Min(mDataBytes, UInteger.MaxValue - 60))
      Dim fmtSize = If(IsAdpcm, 20, 16)
      Dim riffSize = 4 + 8 + fmtSize + If(IsAdpcm, 12, 0) + 8 + dataSize + (dataSize And 1UI)
      mStream.Position = 0
      w.Write("RIFF".ToCharArray())
      w.Write(CUInt(riffSize))
      w.Write("WAVEfmt ".ToCharArray())
      w.Write(fmtSize)
      If IsAdpcm Then
        w.Write(CShort(&H11))
        w.Write(CShort(mChannels))
        w.Write(mRate)
        w.Write(CInt(CLng(mRate) * mBlockAlign \ mSamplesPerBlock))
        w.Write(CShort(mBlockAlign))
        w.Write(CShort(4))
        w.Write(CShort(2))
        w.Write(CShort(mSamplesPerBlock))
        w.Write("fact".ToCharArray())
        w.Write(4)
        w.Write(CUInt(mFrames))
      Else
        w.Write(CShort(1))
        w.Write(CShort(mChannels))
        w.Write(mRate)
        w.Write(mRate * mChannels * 2)
        w.Write(CShort(mChannels * 2))
        w.Write(CShort(16))
      End If
      w.Write("data".ToCharArray())
      w.Write(dataSize)
      w.Flush()
      mStream.Seek(0, SeekOrigin.End)
    End Sub

    Private Sub WriteAdpcmBlock()
      Dim block(mBlockAlign - 1) As Byte
      For ch = 0 To mChannels - 1
        ' The block header holds the first sample exactly.
        mPredictor(ch) = mBlock(ch)
        BitConverter.GetBytes(CShort(mPredictor(ch))).CopyTo(block, ch * 4)
        block(ch * 4 + 2) = CByte(mIndex(ch))
        For s = 1 To mSamplesPerBlock - 1
          Dim k = s - 1
          Dim nibble = EncodeImaSample(ch, mBlock(s * mChannels + ch))
          Dim pos = 4 * mChannels + (k \ 8) * 4 * mChannels + ch * 4 + (k Mod 8) \ 2
          block(pos) = CByte(block(pos) Or If(k Mod 2 = 0, nibble, nibble << 4))
        Next
      Next
      mStream.Write(block, 0, block.Length)
      mDataBytes += block.Length
      mBlock.Clear()
    End Sub

    Private Function EncodeImaSample(ch As Integer, sample As Integer) As Integer
      Dim [step] = ImaStepTable(mIndex(ch))
      Dim diff = sample - mPredictor(ch)
      Dim nibble = 0
      If diff < 0 Then
        nibble = 8
        diff = -diff
      End If
      Dim delta = [step] >> 3
      If diff >= [step] Then nibble = nibble Or 4 : diff -= [step] : delta += [step]
      If diff >= [step] >> 1 Then nibble = nibble Or 2 : diff -= [step] >> 1 : delta += [step] >> 1
      If diff >= [step] >> 2 Then nibble = nibble Or 1 : delta += [step] >> 2
      mPredictor(ch) = Math.Max(-32768, Math.Min(32767, If((nibble And 8) <> 0, mPredictor(ch) - delta, mPredictor(ch) + delta)))
      mIndex(ch) = Math.Max(0, Math.Min(88, mIndex(ch) + ImaIndexTable(nibble)))
      Return nibble
    End Function

    Private Shared ReadOnly ImaIndexTable As Integer() = {-1, -1, -1, -1, 2, 4, 6, 8, -1, -1, -1, -1, 2, 4, 6, 8}
    Private Shared ReadOnly ImaStepTable As Integer() = {
      7, 8, 9, 10, 11, 12, 13, 14, 16, 17, 19, 21, 23, 25, 28, 31, 34, 37, 41, 45, 50, 55, 60, 66, 73, 80, 88, 97, 107, 118,
      130, 143, 157, 173, 190, 209, 230, 253, 279, 307, 337, 371, 408, 449, 494, 544, 598, 658, 724, 796, 876, 963, 1060,
      1166, 1282, 1411, 1552, 1707, 1878, 2066, 2272, 2499, 2749, 3024, 3327, 3660, 4026, 4428, 4871, 5358, 5894, 6484,
      7132, 7845, 8630, 9493, 10442, 11487, 12635, 13899, 15289, 16818, 18500, 20350, 22385, 24623, 27086, 29794, 32767}

    ''' <summary>Writes what is buffered and the final sizes, then closes the file.</summary>
    Public Sub Finish()
      If IsMpeg Then
        Dim out(7199) As Byte
        Dim n = Lame.lame_encode_flush(mLame, out, out.Length)
        If n > 0 Then mStream.Write(out, 0, n)
      Else
        If IsAdpcm AndAlso mBlock.Count > 0 Then
          ' The last block is filled with silence; the fact chunk keeps the true length.
          Dim frames = mFrames
          Do While mBlock.Count > 0
            mBlock.Add(0)
            If mBlock.Count = mSamplesPerBlock * mChannels Then WriteAdpcmBlock()
          Loop
          mFrames = frames
        End If
        If (mDataBytes And 1) = 1 Then mStream.WriteByte(0)
        WriteWavHeader()
      End If
      Dispose()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
      If mLame <> IntPtr.Zero Then Lame.lame_close(mLame)
      mLame = IntPtr.Zero
      mStream.Dispose()
    End Sub

    ''' <summary>The system's LAME MP3 encoder (Debian package libmp3lame0).</summary>
    Private NotInheritable Class Lame
      Private Const LIB_NAME As String = "libmp3lame.so.0"
      <DllImport(LIB_NAME)> Public Shared Function lame_init() As IntPtr
      End Function
      <DllImport(LIB_NAME)> Public Shared Function lame_set_in_samplerate(gfp As IntPtr, rate As Integer) As Integer
      End Function
      <DllImport(LIB_NAME)> Public Shared Function lame_set_out_samplerate(gfp As IntPtr, rate As Integer) As Integer
      End Function
      <DllImport(LIB_NAME)> Public Shared Function lame_set_num_channels(gfp As IntPtr, channels As Integer) As Integer
      End Function
      <DllImport(LIB_NAME)> Public Shared Function lame_set_mode(gfp As IntPtr, mode As Integer) As Integer
      End Function
      <DllImport(LIB_NAME)> Public Shared Function lame_set_brate(gfp As IntPtr, kbps As Integer) As Integer
      End Function
      <DllImport(LIB_NAME)> Public Shared Function lame_set_bWriteVbrTag(gfp As IntPtr, value As Integer) As Integer
      End Function
      <DllImport(LIB_NAME)> Public Shared Function lame_init_params(gfp As IntPtr) As Integer
      End Function
      <DllImport(LIB_NAME)> Public Shared Function lame_encode_buffer(gfp As IntPtr, left As Short(), right As Short(), frames As Integer, mp3buf As Byte(), size As Integer) As Integer
      End Function
      <DllImport(LIB_NAME)> Public Shared Function lame_encode_buffer_interleaved(gfp As IntPtr, pcm As Short(), frames As Integer, mp3buf As Byte(), size As Integer) As Integer
      End Function
      <DllImport(LIB_NAME)> Public Shared Function lame_encode_flush(gfp As IntPtr, mp3buf As Byte(), size As Integer) As Integer
      End Function
      <DllImport(LIB_NAME)> Public Shared Function lame_close(gfp As IntPtr) As Integer
      End Function
    End Class
  End Class
End Namespace
