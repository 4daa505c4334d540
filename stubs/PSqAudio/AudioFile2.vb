' Stand-in for the COM class PSqAUDIOFILE2Lib.AudioFile2 of the PSq audio file component, which is
' not to be had here. It reads 16-bit PCM WAV, IMA ADPCM WAV (its own block decoder) and MPEG audio
' (NLayer), gives durations of Ogg Vorbis (NVorbis) and of AAC/MP4 (Debian's ffprobe), and writes
' 16-bit PCM WAV (NAudio).
Imports System.IO
Imports System.Runtime.InteropServices
Imports NAudio.Wave

Namespace PSqAUDIOFILE2Lib

  Public Class AudioFile2
    Implements IAudioFile2

    Private Enum Source
      None
      Pcm
      ImaAdpcm
      Mpeg
      DurationOnly
    End Enum

    Private mSource As Source
    Private mStream As FileStream
    Private mMpeg As NLayer.MpegFile
    Private mWriter As WaveFileWriter
    Private mFrequency As Integer
    Private mChannels As Integer
    Private mBitrate As Integer
    Private mFormatTag As Integer
    Private mFrames As Long
    Private mPosition As Long
    Private mLastError As ErrorConstants
    ' WAV data chunk and IMA ADPCM block layout
    Private mDataStart As Long
    Private mBlockAlign As Integer
    Private mSamplesPerBlock As Integer
    Private mPending As Short() = New Short() {}
    Private mPendingStart As Integer
    ' Formats set for writing
    Private mPcmFrequency As Integer = FrequencyConstants.FQ_8_KHZ
    Private mPcmChannels As Integer = ChannelsConstants.MONO
    Private mPcmBits As Integer = BitsPerSampleConstants.BPS_16_BIT

    Public Sub OpenFile(fileName As String, Optional FormatType As FormatTypeConstants = FormatTypeConstants.DEFAULT, Optional FlagOpen As FlagOpen = FlagOpen.READ) Implements IAudioFile2.OpenFile
      CloseFile()
      If Not File.Exists(fileName) Then Fail(ErrorConstants.FILEACCESS, "File not found: " & fileName)
      Try
        mStream = New FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        Dim head(11) As Byte
        Dim n = mStream.Read(head, 0, head.Length)
        Dim tag = Text.Encoding.ASCII.GetString(head, 0, Math.Min(n, 4))
        If n = 12 AndAlso tag = "RIFF" AndAlso Text.Encoding.ASCII.GetString(head, 8, 4) = "WAVE" Then
          OpenWav()
        ElseIf tag = "OggS" Then
          mStream.Dispose()
          mStream = Nothing
          Using v As New NVorbis.VorbisReader(fileName)
            SetDurationOnly(v.SampleRate, v.Channels, v.TotalTime.TotalSeconds, v.NominalBitrate)
          End Using
        ElseIf n >= 8 AndAlso Text.Encoding.ASCII.GetString(head, 4, 4) = "ftyp" OrElse IsAdts(head, n) Then
          mStream.Dispose()
          mStream = Nothing
          OpenWithFfprobe(fileName)
        Else
          mStream.Dispose()
          mStream = Nothing
          OpenMpeg(fileName)
        End If
      Catch ex As COMException
        CloseFile()
        Throw
      Catch ex As Exception
        CloseFile()
        Fail(ErrorConstants.FORMATFILE, ex.Message)
      End Try
      mLastError = ErrorConstants.NOERRORS
    End Sub

    Private Shared Function IsAdts(head As Byte(), n As Integer) As Boolean
      ' AAC ADTS: a 12-bit sync word with the MPEG layer bits 00, which MPEG audio never uses.
      Return n >= 2 AndAlso head(0) = &HFF AndAlso (head(1) And &HF6) = &HF0
    End Function

    Private Sub OpenWav()
      Dim r As New BinaryReader(mStream)
      Dim factFrames As Long = -1
      Dim bits As Integer
      Do
        If mStream.Position + 8 > mStream.Length Then Fail(ErrorConstants.FORMATFILE, "No data chunk")
        Dim id = Text.Encoding.ASCII.GetString(r.ReadBytes(4))
        Dim size As Long = r.ReadUInt32()
        Dim start = mStream.Position
        Select Case id
          Case "fmt "
            mFormatTag = r.ReadUInt16()
            mChannels = r.ReadUInt16()
            mFrequency = r.ReadInt32()
            mBitrate = r.ReadInt32() * 8
            mBlockAlign = r.ReadUInt16()
            bits = r.ReadUInt16()
            If mFormatTag = &H11 AndAlso size >= 20 Then
              r.ReadUInt16()
              mSamplesPerBlock = r.ReadUInt16()
            End If
          Case "fact"
            factFrames = r.ReadUInt32()
          Case "data"
            mDataStart = start
            size = Math.Min(size, mStream.Length - start)
            If mFormatTag = 1 AndAlso bits = 16 Then
              mSource = Source.Pcm
              mFrames = size \ mBlockAlign
            ElseIf mFormatTag = &H11 AndAlso bits = 4 AndAlso mChannels > 0 Then
              mSource = Source.ImaAdpcm
              If mSamplesPerBlock = 0 Then mSamplesPerBlock = (mBlockAlign - 4 * mChannels) * 2 \ mChannels + 1
              mFrames = (size \ mBlockAlign) * mSamplesPerBlock
              If factFrames >= 0 AndAlso factFrames < mFrames Then mFrames = factFrames
            Else
              Fail(ErrorConstants.FORMATNOTSUPPORT, "WAVE format " & mFormatTag & " with " & bits & " bits is not supported")
            End If
            If mFrequency <= 0 OrElse mChannels <= 0 Then Fail(ErrorConstants.FORMATFILE, "Invalid format chunk")
            mStream.Position = mDataStart
            Return
        End Select
        mStream.Position = start + size + (size And 1)
      Loop
    End Sub

    Private Sub OpenMpeg(fileName As String)
      mMpeg = New NLayer.MpegFile(fileName)
      If mMpeg.SampleRate <= 0 OrElse mMpeg.Length <= 0 Then Fail(ErrorConstants.FORMATFILE, "Not an audio file: " & fileName)
      mSource = Source.Mpeg
      mFrequency = mMpeg.SampleRate
      mChannels = mMpeg.Channels
      mFrames = mMpeg.Length \ (4 * mChannels)
      mFormatTag = If(fileName.ToLower.EndsWith(".mp2"), &H50, &H55)
      If mFrames > 0 Then mBitrate = CInt(New FileInfo(fileName).Length * 8L * mFrequency \ mFrames)
    End Sub

    Private Sub OpenWithFfprobe(fileName As String)
      Dim psi As New ProcessStartInfo("ffprobe", "-v error -select_streams a:0 -show_entries stream=sample_rate,channels:format=duration,bit_rate -of default=noprint_wrappers=1 """ & fileName & """") With {
        .UseShellExecute = False, .RedirectStandardOutput = True, .CreateNoWindow = True}
      Dim values As New Dictionary(Of String, String)
      Using p = Process.Start(psi)
        For Each line In p.StandardOutput.ReadToEnd().Split({ControlChars.Lf, ControlChars.Cr}, StringSplitOptions.RemoveEmptyEntries)
          Dim i = line.IndexOf("="c)
          If i > 0 Then values(line.Substring(0, i)) = line.Substring(i + 1)
        Next
        p.WaitForExit()
      End Using
      Dim seconds As Double
      If Not values.ContainsKey("duration") OrElse Not Double.TryParse(values("duration"), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, seconds) Then
        Fail(ErrorConstants.FORMATFILE, "Not an audio file: " & fileName)
      End If
      SetDurationOnly(CInt(Val(values("sample_rate"))), CInt(Val(values("channels"))), seconds, CInt(Val(values("bit_rate"))))
    End Sub

    Private Sub SetDurationOnly(rate As Integer, channels As Integer, seconds As Double, bitrate As Integer)
      mSource = Source.DurationOnly
      mFrequency = rate
      mChannels = channels
      mFrames = CLng(seconds * rate)
      mBitrate = bitrate
    End Sub

    Private Sub Fail(code As ErrorConstants, message As String)
      mLastError = code
      Throw New COMException(message, code)
    End Sub

    Public Sub CloseFile() Implements IAudioFile2.CloseFile
      mWriter?.Dispose()
      mWriter = Nothing
      mStream?.Dispose()
      mStream = Nothing
      mMpeg?.Dispose()
      mMpeg = Nothing
      mSource = Source.None
      mPending = New Short() {}
      mPendingStart = 0
      mPosition = 0
    End Sub

    Public Function ReadFile(nSamples As Integer) As Array Implements IAudioFile2.ReadFile
      Dim frames = CInt(Math.Max(0, Math.Min(nSamples, mFrames - mPosition)))
      Dim result(frames * mChannels - 1) As Short
      Dim got As Integer
      Select Case mSource
        Case Source.Pcm
          Dim bytes(frames * mBlockAlign - 1) As Byte
          Dim n = mStream.Read(bytes, 0, bytes.Length)
          got = n \ mBlockAlign
          Buffer.BlockCopy(bytes, 0, result, 0, got * mBlockAlign)
        Case Source.ImaAdpcm
          Do While got < frames
            If mPendingStart >= mPending.Length AndAlso Not DecodeImaBlock() Then Exit Do
            Dim take = Math.Min(frames - got, (mPending.Length - mPendingStart) \ mChannels)
            Array.Copy(mPending, mPendingStart, result, got * mChannels, take * mChannels)
            mPendingStart += take * mChannels
            got += take
          Loop
        Case Source.Mpeg
          Dim floats(frames * mChannels - 1) As Single
          Dim n = 0
          Do While n < floats.Length
            Dim r = mMpeg.ReadSamples(floats, n, floats.Length - n)
            If r <= 0 Then Exit Do
            n += r
          Loop
          got = n \ mChannels
          For i = 0 To got * mChannels - 1
            result(i) = CShort(Math.Max(-32768, Math.Min(32767, Math.Round(floats(i) * 32768))))
          Next
        Case Else
          Return New Short() {}
      End Select
      mPosition += got
      If got < frames Then ReDim Preserve result(got * mChannels - 1)
      Return result
    End Function

    ''' <summary>Decodes the next IMA ADPCM block into mPending; False at the end of the data.</summary>
    Private Function DecodeImaBlock() As Boolean
      Dim block(mBlockAlign - 1) As Byte
      Dim n = mStream.Read(block, 0, block.Length)
      If n < 4 * mChannels Then Return False
      Dim samples = Math.Min(mSamplesPerBlock, (n - 4 * mChannels) * 2 \ mChannels + 1)
      Dim out(samples * mChannels - 1) As Short
      For ch = 0 To mChannels - 1
        Dim predictor As Integer = BitConverter.ToInt16(block, ch * 4)
        Dim index As Integer = Math.Min(88, CInt(block(ch * 4 + 2)))
        out(ch) = CShort(predictor)
        ' After the headers, each channel has 4-byte groups of 8 samples, low nibble first.
        For s = 1 To samples - 1
          Dim k = s - 1
          Dim b = block(4 * mChannels + (k \ 8) * 4 * mChannels + ch * 4 + (k Mod 8) \ 2)
          Dim nibble = If(k Mod 2 = 0, b And &HF, b >> 4)
          Dim [step] = ImaStepTable(index)
          Dim diff = [step] >> 3
          If (nibble And 4) <> 0 Then diff += [step]
          If (nibble And 2) <> 0 Then diff += [step] >> 1
          If (nibble And 1) <> 0 Then diff += [step] >> 2
          predictor = If((nibble And 8) <> 0, predictor - diff, predictor + diff)
          predictor = Math.Max(-32768, Math.Min(32767, predictor))
          index = Math.Max(0, Math.Min(88, index + ImaIndexTable(nibble)))
          out(s * mChannels + ch) = CShort(predictor)
        Next
      Next
      mPending = out
      mPendingStart = 0
      Return True
    End Function

    Private Shared ReadOnly ImaIndexTable As Integer() = {-1, -1, -1, -1, 2, 4, 6, 8, -1, -1, -1, -1, 2, 4, 6, 8}
    Private Shared ReadOnly ImaStepTable As Integer() = {
      7, 8, 9, 10, 11, 12, 13, 14, 16, 17, 19, 21, 23, 25, 28, 31, 34, 37, 41, 45, 50, 55, 60, 66, 73, 80, 88, 97, 107, 118,
      130, 143, 157, 173, 190, 209, 230, 253, 279, 307, 337, 371, 408, 449, 494, 544, 598, 658, 724, 796, 876, 963, 1060,
      1166, 1282, 1411, 1552, 1707, 1878, 2066, 2272, 2499, 2749, 3024, 3327, 3660, 4026, 4428, 4871, 5358, 5894, 6484,
      7132, 7845, 8630, 9493, 10442, 11487, 12635, 13899, 15289, 16818, 18500, 20350, 22385, 24623, 27086, 29794, 32767}

    Public Function SeekFile(nSamples As Integer, Optional Origin As FileSeekConstants = FileSeekConstants.BEGIN_POS) As Integer Implements IAudioFile2.SeekFile
      Dim target As Long = nSamples
      If Origin = FileSeekConstants.CURRENT_POS Then target += mPosition
      If Origin = FileSeekConstants.END_POS Then target += mFrames
      target = Math.Max(0, Math.Min(mFrames, target))
      Select Case mSource
        Case Source.Pcm
          mStream.Position = mDataStart + target * mBlockAlign
        Case Source.ImaAdpcm
          mStream.Position = mDataStart + (target \ mSamplesPerBlock) * mBlockAlign
          mPending = New Short() {}
          mPendingStart = 0
          If target Mod mSamplesPerBlock <> 0 AndAlso DecodeImaBlock() Then mPendingStart = CInt(target Mod mSamplesPerBlock) * mChannels
        Case Source.Mpeg
          mMpeg.Position = target * 4 * mChannels
        Case Else
          Fail(ErrorConstants.INVALIDOPERATION, "No file open for reading")
      End Select
      mPosition = target
      Return 0
    End Function

    Public Sub CreateFile(fileName As String, Optional FormatType As FormatTypeConstants = FormatTypeConstants.DEFAULT) Implements IAudioFile2.CreateFile
      CloseFile()
      If FormatType <> FormatTypeConstants.WAV AndAlso FormatType <> FormatTypeConstants.DEFAULT Then Fail(ErrorConstants.FORMATNOTSUPPORT, "Only WAV files are written")
      Try
        mWriter = New WaveFileWriter(fileName, New WaveFormat(mPcmFrequency, mPcmBits, mPcmChannels))
      Catch ex As Exception
        Fail(ErrorConstants.FILEACCESS, ex.Message)
      End Try
      mFrequency = mPcmFrequency
      mChannels = mPcmChannels
      mFormatTag = 1
      mBitrate = mPcmFrequency * mPcmChannels * mPcmBits
      mFrames = 0
      mLastError = ErrorConstants.NOERRORS
    End Sub

    Public Sub WriteFile(ByRef PCMArray As Array) Implements IAudioFile2.WriteFile
      If mWriter Is Nothing Then Fail(ErrorConstants.INVALIDOPERATION, "No file created")
      Dim samples = DirectCast(PCMArray, Short())
      mWriter.WriteSamples(samples, 0, samples.Length)
      mFrames += samples.Length \ mChannels
    End Sub

    Public Sub SetFormatArray(Optional Frequency As FrequencyConstants = FrequencyConstants.FQ_44_KHZ, Optional nChannels As ChannelsConstants = ChannelsConstants.STEREO) Implements IAudioFile2.SetFormatArray
      ' The arrays handed to WriteFile have the format of the PCM file in every use; reads are not converted.
    End Sub

    Public Sub SetFormatPCM(Optional Frequency As FrequencyConstants = FrequencyConstants.FQ_8_KHZ, Optional nChannels As ChannelsConstants = ChannelsConstants.MONO, Optional BitsPerSample As BitsPerSampleConstants = BitsPerSampleConstants.BPS_16_BIT) Implements IAudioFile2.SetFormatPCM
      mPcmFrequency = Frequency
      mPcmChannels = nChannels
      mPcmBits = BitsPerSample
    End Sub

    Public ReadOnly Property Frequency As FrequencyConstants Implements IAudioFile2.Frequency
      Get
        Return CType(mFrequency, FrequencyConstants)
      End Get
    End Property

    Public ReadOnly Property Status As Short Implements IAudioFile2.Status
      Get
        Return If(mSource <> Source.None OrElse mWriter IsNot Nothing, 1S, 0S)
      End Get
    End Property

    Public ReadOnly Property nChannels As ChannelsConstants Implements IAudioFile2.nChannels
      Get
        Return CType(mChannels, ChannelsConstants)
      End Get
    End Property

    Public ReadOnly Property Bitrate As Integer Implements IAudioFile2.Bitrate
      Get
        Return mBitrate
      End Get
    End Property

    Public ReadOnly Property Duration As Integer Implements IAudioFile2.Duration
      Get
        Return If(mFrequency > 0, CInt(mFrames * 1000 \ mFrequency), 0)
      End Get
    End Property

    Public ReadOnly Property LastErrorNum As ErrorConstants Implements IAudioFile2.LastErrorNum
      Get
        Return mLastError
      End Get
    End Property

    Public ReadOnly Property FormatTag As Integer Implements IAudioFile2.FormatTag
      Get
        Return mFormatTag
      End Get
    End Property
  End Class
End Namespace
