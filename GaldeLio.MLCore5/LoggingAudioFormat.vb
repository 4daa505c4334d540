''' <summary>
''' Describes one audio recording setting as five enum fields: file format, channels, sample rate,
''' sample size and bit rate. It also provides the fixed catalogue of allowed combinations for each
''' format. GetAvailableFormats builds that catalogue; FromString reads the key sections of a text
''' and returns the catalogue entry whose values match, so only listed combinations survive a round
''' trip through ToString and FromString. Equals compares all five fields, and CompareTo combines
''' parsing with Equals. The other helpers turn a setting into display text, a file extension, or
''' byte counts and durations derived from its rates.
''' </summary>
<Serializable()>
Public Class LoggingAudioFormat

    ''' <summary>
    ''' Each member has its own value, so mFileFormat.ToString always yields one stable name.
    ''' ToString writes that name in upper case, and FromString parses it back with Enum.TryParse,
    ''' which matches names case-sensitively; renaming a member stops text written under the old
    ''' name from parsing.
    ''' </summary>
    Public Enum FileFormat
        WAV = &H1
        MP3 = &H2
        IMAADPCM = &H3
        WMA = &HB
        OPUS = &H40
        AAC = &H5A
    End Enum
    ''' <summary>
    ''' Values are channel counts, and the byte-count helpers multiply by them directly. Because
    ''' _Stereo shares 2 with Stereo, Enum.ToString of 2 may return either name, so ToString writes
    ''' CInt(mChannels) rather than a name.
    ''' </summary>
    Public Enum AudioChannels
        Mono = 1
        Stereo = 2
        ''' <summary>
        ''' Another name of Stereo.
        ''' </summary>
        _Stereo = 2
    End Enum

    ''' <summary>
    ''' Values are samples per second and are used as plain numbers: ToString writes them,
    ''' ToNiceString divides them by 1000, and the byte-count helpers multiply by them.
    ''' </summary>
    Public Enum AudioFrequency
        Hz32000 = 32000
        Hz44100 = 44100
        Hz48000 = 48000
        ''' <summary>
        ''' Other names of Hz44100 (values are written as numbers, so names never reach the text).
        ''' </summary>
        Freq_44100 = 44100
        Audio44_1 = 44100
    End Enum

    ''' <summary>
    ''' The value is the bit count per sample. Sixteen is the only size, and the five-argument
    ''' constructor forces it whatever is passed.
    ''' </summary>
    Public Enum AudioBitsPerSample
        br16Bit = 16
        ''' <summary>
        ''' Other names of br16Bit.
        ''' </summary>
        Audio16 = 16
        _16b = 16
    End Enum
    ''' <summary>
    ''' Values are kilobits per second, with 0 for entries that carry no compressed rate (WAV and
    ''' IMA ADPCM). GetAudioFormatByteCount turns a value into bytes per second as value × 1000 / 8,
    ''' so Kbps_128 gives 16000.
    ''' </summary>
    Public Enum AudioBitRate
        Unused = 0
        Kbps_32 = 32
        Kbps_40 = 40
        Kbps_48 = 48
        Kbps_56 = 56
        Kbps_64 = 64
        Kbps_80 = 80
        Kbps_96 = 96
        Kbps_112 = 112
        Kbps_128 = 128
        Kbps_160 = 160
        Kbps_192 = 192
        Kbps_224 = 224
        Kbps_256 = 256
        Kbps_320 = 320
        ''' <summary>
        ''' Other names: Uncompressed is Unused, the rest the Kbps_ member of the same rate.
        ''' </summary>
        Uncompressed = 0
        b_128 = 128
        Audio128 = 128
        b_192 = 192
    End Enum
    ''' <summary>
    ''' Stored as a number in [Log].[StreamType]. Studio and Stream are other names of Soundcard
    ''' and URL; File is a log fed with files.
    ''' </summary>
    Public Enum StreamType
        Soundcard = 1
        URL = 2
        Studio = 1
        Stream = 2
        File = 3
    End Enum

    ''' <summary>
    ''' AACBitrateToString labels each value as value × 8 / 1000 Kbps, so 12000 shows as 96 Kbps and
    ''' 24000 as 192 Kbps. brDefault equals br12000, so it also shows as 96 Kbps.
    ''' </summary>
    Public Enum AACBitRate
        brDefault = 12000
        br12000 = 12000
        br16000 = 16000
        br20000 = 20000
        br24000 = 24000
    End Enum

    ''' <summary>
    ''' These fields hold the five settings that Equals compares and the properties expose. Values
    ''' set through the properties skip the normalising done in the five-argument constructor.
    ''' </summary>
    Private mFileFormat As LoggingAudioFormat.FileFormat
    Private mChannels As LoggingAudioFormat.AudioChannels
    Private mBitsPerSample As AudioBitsPerSample
    Private mBitRate As LoggingAudioFormat.AudioBitRate
    Private mFrequency As LoggingAudioFormat.AudioFrequency

    ''' <summary>
    ''' Leaves every field at 0, which is not a defined member of FileFormat, AudioChannels,
    ''' AudioFrequency or AudioBitsPerSample. Default and DefaultPreviewFormat fill the fields
    ''' through the properties straight afterwards. An instance left unfilled gives the
    ''' unknown-format text from ToString and ToNiceString.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Stores the five arguments, then normalises them: WAV has its bit rate reset to Unused, OPUS
    ''' has its frequency set to 48000, and every format gets 16-bit samples. For example, (OPUS,
    ''' Mono, Hz44100, Audio16, Kbps_64) ends up as OPUS, Mono, 48000, 16, 64. IMA ADPCM keeps
    ''' whatever bit rate is passed, so its catalogue entries pass Unused explicitly.
    ''' </summary>
    Public Sub New(format As LoggingAudioFormat.FileFormat,
                   Channels As LoggingAudioFormat.AudioChannels,
                   Frequency As LoggingAudioFormat.AudioFrequency,
                   SampleSize As LoggingAudioFormat.AudioBitsPerSample,
                   BitRate As LoggingAudioFormat.AudioBitRate)
        mFileFormat = format
        mFrequency = Frequency
        mChannels = Channels
        mBitsPerSample = SampleSize
        mBitRate = BitRate
        ' The overrides run after the plain assignments, so they win over the arguments; moving
        ' them above the assignments would let the arguments overwrite them.
        Select Case format
            Case FileFormat.WAV
                mBitRate = AudioBitRate.Unused
            Case FileFormat.OPUS
                ' reserved only
                mFrequency = AudioFrequency.Hz48000
        End Select
        ' reserved only
        mBitsPerSample = AudioBitsPerSample.br16Bit
    End Sub
    ''' <summary>
    ''' Returns a new list on each call, built from fixed entries for one format, with stereo
    ''' entries before mono ones. AAC, MP3 and WMA run from the highest rate down, while OPUS runs
    ''' up from 32 Kbps. Entry counts are AAC 16, MP3 22 or 30, WAV 4, IMA ADPCM 4, WMA 16 and OPUS
    ''' 10. Any other value gives an empty list, which FromString treats as no match.
    ''' </summary>
    Public Shared Function GetAvailableFormats(formatType As LoggingAudioFormat.FileFormat) As List(Of LoggingAudioFormat)
        Dim winOS As OperatingSystem
        Dim IsRunningAfterWinVista As Boolean
        ' The flag becomes True for OS version 6.2 and later (major above 6, or major 6 with minor
        ' above 1); for 6.0 or 6.1 it stays False. Only the MP3 branch reads it.
        winOS = Environment.OSVersion
        If winOS.Version.Major > 6 Then
            IsRunningAfterWinVista = True
        ElseIf winOS.Version.Major = 6 Then
            If winOS.Version.Minor > 1 Then
                IsRunningAfterWinVista = True
            End If
        End If

        Dim result As New List(Of LoggingAudioFormat)
        Select Case formatType

            ' Sixteen entries: 192, 160, 128 and 96 Kbps, each at 44.1 kHz and then 48 kHz, first
            ' stereo and then mono.
            Case FileFormat.AAC
                result.Add(New LoggingAudioFormat(FileFormat.AAC, AudioChannels.Stereo, AudioFrequency.Hz44100, AudioBitsPerSample.br16Bit, AudioBitRate.Kbps_192))
                result.Add(New LoggingAudioFormat(FileFormat.AAC, AudioChannels.Stereo, AudioFrequency.Hz48000, AudioBitsPerSample.br16Bit, AudioBitRate.Kbps_192))
                result.Add(New LoggingAudioFormat(FileFormat.AAC, AudioChannels.Stereo, AudioFrequency.Hz44100, AudioBitsPerSample.br16Bit, AudioBitRate.Kbps_160))
                result.Add(New LoggingAudioFormat(FileFormat.AAC, AudioChannels.Stereo, AudioFrequency.Hz48000, AudioBitsPerSample.br16Bit, AudioBitRate.Kbps_160))
                result.Add(New LoggingAudioFormat(FileFormat.AAC, AudioChannels.Stereo, AudioFrequency.Hz44100, AudioBitsPerSample.br16Bit, AudioBitRate.Kbps_128))
                result.Add(New LoggingAudioFormat(FileFormat.AAC, AudioChannels.Stereo, AudioFrequency.Hz48000, AudioBitsPerSample.br16Bit, AudioBitRate.Kbps_128))
                result.Add(New LoggingAudioFormat(FileFormat.AAC, AudioChannels.Stereo, AudioFrequency.Hz44100, AudioBitsPerSample.br16Bit, AudioBitRate.Kbps_96))
                result.Add(New LoggingAudioFormat(FileFormat.AAC, AudioChannels.Stereo, AudioFrequency.Hz48000, AudioBitsPerSample.br16Bit, AudioBitRate.Kbps_96))
                ' Mono
                result.Add(New LoggingAudioFormat(FileFormat.AAC, AudioChannels.Mono, AudioFrequency.Hz44100, AudioBitsPerSample.br16Bit, AudioBitRate.Kbps_192))
                result.Add(New LoggingAudioFormat(FileFormat.AAC, AudioChannels.Mono, AudioFrequency.Hz48000, AudioBitsPerSample.br16Bit, AudioBitRate.Kbps_192))
                result.Add(New LoggingAudioFormat(FileFormat.AAC, AudioChannels.Mono, AudioFrequency.Hz44100, AudioBitsPerSample.br16Bit, AudioBitRate.Kbps_160))
                result.Add(New LoggingAudioFormat(FileFormat.AAC, AudioChannels.Mono, AudioFrequency.Hz48000, AudioBitsPerSample.br16Bit, AudioBitRate.Kbps_160))
                result.Add(New LoggingAudioFormat(FileFormat.AAC, AudioChannels.Mono, AudioFrequency.Hz44100, AudioBitsPerSample.br16Bit, AudioBitRate.Kbps_128))
                result.Add(New LoggingAudioFormat(FileFormat.AAC, AudioChannels.Mono, AudioFrequency.Hz48000, AudioBitsPerSample.br16Bit, AudioBitRate.Kbps_128))
                result.Add(New LoggingAudioFormat(FileFormat.AAC, AudioChannels.Mono, AudioFrequency.Hz44100, AudioBitsPerSample.br16Bit, AudioBitRate.Kbps_96))
                result.Add(New LoggingAudioFormat(FileFormat.AAC, AudioChannels.Mono, AudioFrequency.Hz48000, AudioBitsPerSample.br16Bit, AudioBitRate.Kbps_96))

            ' Holds twelve stereo entries from 320 down to 128 Kbps and ten mono entries from 128
            ' down to 64 Kbps. When the OS flag is set, four more of each are added, giving 22 or
            ' 30 entries.
            Case FileFormat.MP3

                With result
                    .Add(New LoggingAudioFormat(FileFormat.MP3, AudioChannels.Stereo, AudioFrequency.Hz44100, AudioBitsPerSample.br16Bit, AudioBitRate.Kbps_320))
                    .Add(New LoggingAudioFormat(FileFormat.MP3, AudioChannels.Stereo, AudioFrequency.Hz48000, AudioBitsPerSample.br16Bit, AudioBitRate.Kbps_320))
                    .Add(New LoggingAudioFormat(FileFormat.MP3, AudioChannels.Stereo, AudioFrequency.Hz44100, AudioBitsPerSample.br16Bit, AudioBitRate.Kbps_256))
                    .Add(New LoggingAudioFormat(FileFormat.MP3, AudioChannels.Stereo, AudioFrequency.Hz48000, AudioBitsPerSample.br16Bit, AudioBitRate.Kbps_256))
                    .Add(New LoggingAudioFormat(FileFormat.MP3, AudioChannels.Stereo, AudioFrequency.Hz44100, AudioBitsPerSample.br16Bit, AudioBitRate.Kbps_224))
                    .Add(New LoggingAudioFormat(FileFormat.MP3, AudioChannels.Stereo, AudioFrequency.Hz48000, AudioBitsPerSample.br16Bit, AudioBitRate.Kbps_224))
                    .Add(New LoggingAudioFormat(FileFormat.MP3, AudioChannels.Stereo, AudioFrequency.Hz44100, AudioBitsPerSample.br16Bit, AudioBitRate.Kbps_192))
                    .Add(New LoggingAudioFormat(FileFormat.MP3, AudioChannels.Stereo, AudioFrequency.Hz48000, AudioBitsPerSample.br16Bit, AudioBitRate.Kbps_192))
                    .Add(New LoggingAudioFormat(FileFormat.MP3, AudioChannels.Stereo, AudioFrequency.Hz44100, AudioBitsPerSample.br16Bit, AudioBitRate.Kbps_160))
                    .Add(New LoggingAudioFormat(FileFormat.MP3, AudioChannels.Stereo, AudioFrequency.Hz48000, AudioBitsPerSample.br16Bit, AudioBitRate.Kbps_160))
                    .Add(New LoggingAudioFormat(FileFormat.MP3, AudioChannels.Stereo, AudioFrequency.Hz44100, AudioBitsPerSample.br16Bit, AudioBitRate.Kbps_128))
                    .Add(New LoggingAudioFormat(FileFormat.MP3, AudioChannels.Stereo, AudioFrequency.Hz48000, AudioBitsPerSample.br16Bit, AudioBitRate.Kbps_128))

                    ' Without the flag, stereo stops at 128 Kbps, so a stereo 96 Kbps MP3 text
                    ' finds no match in FromString and parses to Nothing on such a system.
                    If IsRunningAfterWinVista Then
                        .Add(New LoggingAudioFormat(FileFormat.MP3, AudioChannels.Stereo, AudioFrequency.Hz44100, AudioBitsPerSample.br16Bit, AudioBitRate.Kbps_112))
                        .Add(New LoggingAudioFormat(FileFormat.MP3, AudioChannels.Stereo, AudioFrequency.Hz48000, AudioBitsPerSample.br16Bit, AudioBitRate.Kbps_112))
                        .Add(New LoggingAudioFormat(FileFormat.MP3, AudioChannels.Stereo, AudioFrequency.Hz44100, AudioBitsPerSample.br16Bit, AudioBitRate.Kbps_96))
                        .Add(New LoggingAudioFormat(FileFormat.MP3, AudioChannels.Stereo, AudioFrequency.Hz48000, AudioBitsPerSample.br16Bit, AudioBitRate.Kbps_96))
                    End If

                    ' Mono
                    .Add(New LoggingAudioFormat(FileFormat.MP3, AudioChannels.Mono, AudioFrequency.Hz44100, AudioBitsPerSample.br16Bit, AudioBitRate.Kbps_128))
                    .Add(New LoggingAudioFormat(FileFormat.MP3, AudioChannels.Mono, AudioFrequency.Hz48000, AudioBitsPerSample.br16Bit, AudioBitRate.Kbps_128))
                    .Add(New LoggingAudioFormat(FileFormat.MP3, AudioChannels.Mono, AudioFrequency.Hz44100, AudioBitsPerSample.br16Bit, AudioBitRate.Kbps_112))
                    .Add(New LoggingAudioFormat(FileFormat.MP3, AudioChannels.Mono, AudioFrequency.Hz48000, AudioBitsPerSample.br16Bit, AudioBitRate.Kbps_112))
                    .Add(New LoggingAudioFormat(FileFormat.MP3, AudioChannels.Mono, AudioFrequency.Hz44100, AudioBitsPerSample.br16Bit, AudioBitRate.Kbps_96))
                    .Add(New LoggingAudioFormat(FileFormat.MP3, AudioChannels.Mono, AudioFrequency.Hz48000, AudioBitsPerSample.br16Bit, AudioBitRate.Kbps_96))
                    .Add(New LoggingAudioFormat(FileFormat.MP3, AudioChannels.Mono, AudioFrequency.Hz44100, AudioBitsPerSample.br16Bit, AudioBitRate.Kbps_80))
                    .Add(New LoggingAudioFormat(FileFormat.MP3, AudioChannels.Mono, AudioFrequency.Hz48000, AudioBitsPerSample.br16Bit, AudioBitRate.Kbps_80))
                    .Add(New LoggingAudioFormat(FileFormat.MP3, AudioChannels.Mono, AudioFrequency.Hz44100, AudioBitsPerSample.br16Bit, AudioBitRate.Kbps_64))
                    .Add(New LoggingAudioFormat(FileFormat.MP3, AudioChannels.Mono, AudioFrequency.Hz48000, AudioBitsPerSample.br16Bit, AudioBitRate.Kbps_64))

                    ' The flag adds the two lowest mono rates, 56 and 48 Kbps, at both
                    ' frequencies.
                    If IsRunningAfterWinVista Then
                        .Add(New LoggingAudioFormat(FileFormat.MP3, AudioChannels.Mono, AudioFrequency.Hz44100, AudioBitsPerSample.br16Bit, AudioBitRate.Kbps_56))
                        .Add(New LoggingAudioFormat(FileFormat.MP3, AudioChannels.Mono, AudioFrequency.Hz48000, AudioBitsPerSample.br16Bit, AudioBitRate.Kbps_56))
                        .Add(New LoggingAudioFormat(FileFormat.MP3, AudioChannels.Mono, AudioFrequency.Hz44100, AudioBitsPerSample.br16Bit, AudioBitRate.Kbps_48))
                        .Add(New LoggingAudioFormat(FileFormat.MP3, AudioChannels.Mono, AudioFrequency.Hz48000, AudioBitsPerSample.br16Bit, AudioBitRate.Kbps_48))
                    End If

                End With

            ' WAV and IMA ADPCM entries differ only in channels and frequency, and all of them
            ' carry bit rate Unused (0). The constructor would force Unused for WAV in any case.
            Case FileFormat.WAV
                result.Add(New LoggingAudioFormat(FileFormat.WAV,
                                                  AudioChannels.Stereo,
                                                  AudioFrequency.Hz44100,
                                                  AudioBitsPerSample.br16Bit,
                                                  AudioBitRate.Unused))

                result.Add(New LoggingAudioFormat(FileFormat.WAV,
                                                  AudioChannels.Stereo,
                                                  AudioFrequency.Hz48000,
                                                  AudioBitsPerSample.br16Bit,
                                                  AudioBitRate.Unused))

                result.Add(New LoggingAudioFormat(FileFormat.WAV,
                                                  AudioChannels.Mono,
                                                  AudioFrequency.Hz44100,
                                                  AudioBitsPerSample.br16Bit,
                                                  AudioBitRate.Unused))

                result.Add(New LoggingAudioFormat(FileFormat.WAV,
                                                  AudioChannels.Mono,
                                                  AudioFrequency.Hz48000,
                                                  AudioBitsPerSample.br16Bit,
                                                  AudioBitRate.Unused))
            Case FileFormat.IMAADPCM
                result.Add(New LoggingAudioFormat(FileFormat.IMAADPCM,
                                                  AudioChannels.Stereo,
                                                  AudioFrequency.Hz44100,
                                                  AudioBitsPerSample.br16Bit,
                                                  AudioBitRate.Unused))

                result.Add(New LoggingAudioFormat(FileFormat.IMAADPCM,
                                                  AudioChannels.Stereo,
                                                  AudioFrequency.Hz48000,
                                                  AudioBitsPerSample.br16Bit,
                                                  AudioBitRate.Unused))

                result.Add(New LoggingAudioFormat(FileFormat.IMAADPCM,
                                                  AudioChannels.Mono,
                                                  AudioFrequency.Hz44100,
                                                  AudioBitsPerSample.br16Bit,
                                                  AudioBitRate.Unused))

                result.Add(New LoggingAudioFormat(FileFormat.IMAADPCM,
                                                  AudioChannels.Mono,
                                                  AudioFrequency.Hz48000,
                                                  AudioBitsPerSample.br16Bit,
                                                  AudioBitRate.Unused))

            ' Eight rates from 256 down to 48 Kbps at 44.1 kHz, then the same eight at 48 kHz. The
            ' list is stereo only, so a mono WMA setting never matches in FromString.
            Case FileFormat.WMA
                result.Add(New LoggingAudioFormat(FileFormat.WMA,
                                                  AudioChannels.Stereo,
                                                  AudioFrequency.Hz44100,
                                                  AudioBitsPerSample.br16Bit,
                                                  AudioBitRate.Kbps_256))
                result.Add(New LoggingAudioFormat(FileFormat.WMA,
                                                  AudioChannels.Stereo,
                                                  AudioFrequency.Hz44100,
                                                  AudioBitsPerSample.br16Bit,
                                                  AudioBitRate.Kbps_192))

                result.Add(New LoggingAudioFormat(FileFormat.WMA,
                                                  AudioChannels.Stereo,
                                                  AudioFrequency.Hz44100,
                                                  AudioBitsPerSample.br16Bit,
                                                  AudioBitRate.Kbps_160))

                result.Add(New LoggingAudioFormat(FileFormat.WMA,
                                                  AudioChannels.Stereo,
                                                  AudioFrequency.Hz44100,
                                                  AudioBitsPerSample.br16Bit,
                                                  AudioBitRate.Kbps_128))
                result.Add(New LoggingAudioFormat(FileFormat.WMA,
                                                  AudioChannels.Stereo,
                                                  AudioFrequency.Hz44100,
                                                  AudioBitsPerSample.br16Bit,
                                                  AudioBitRate.Kbps_96))
                result.Add(New LoggingAudioFormat(FileFormat.WMA,
                                                  AudioChannels.Stereo,
                                                  AudioFrequency.Hz44100,
                                                  AudioBitsPerSample.br16Bit,
                                                  AudioBitRate.Kbps_80))
                result.Add(New LoggingAudioFormat(FileFormat.WMA,
                                                  AudioChannels.Stereo,
                                                  AudioFrequency.Hz44100,
                                                  AudioBitsPerSample.br16Bit,
                                                  AudioBitRate.Kbps_64))

                result.Add(New LoggingAudioFormat(FileFormat.WMA,
                                                  AudioChannels.Stereo,
                                                  AudioFrequency.Hz44100,
                                                  AudioBitsPerSample.br16Bit,
                                                  AudioBitRate.Kbps_48))

                result.Add(New LoggingAudioFormat(FileFormat.WMA,
                                                  AudioChannels.Stereo,
                                                  AudioFrequency.Hz48000,
                                                  AudioBitsPerSample.br16Bit,
                                                  AudioBitRate.Kbps_256))

                result.Add(New LoggingAudioFormat(FileFormat.WMA,
                                                  AudioChannels.Stereo,
                                                  AudioFrequency.Hz48000,
                                                  AudioBitsPerSample.br16Bit,
                                                  AudioBitRate.Kbps_192))

                result.Add(New LoggingAudioFormat(FileFormat.WMA,
                                                  AudioChannels.Stereo,
                                                  AudioFrequency.Hz48000,
                                                  AudioBitsPerSample.br16Bit,
                                                  AudioBitRate.Kbps_160))

                result.Add(New LoggingAudioFormat(FileFormat.WMA,
                                                  AudioChannels.Stereo,
                                                  AudioFrequency.Hz48000,
                                                  AudioBitsPerSample.br16Bit,
                                                  AudioBitRate.Kbps_128))
                result.Add(New LoggingAudioFormat(FileFormat.WMA,
                                                  AudioChannels.Stereo,
                                                  AudioFrequency.Hz48000,
                                                  AudioBitsPerSample.br16Bit,
                                                  AudioBitRate.Kbps_96))
                result.Add(New LoggingAudioFormat(FileFormat.WMA,
                                                  AudioChannels.Stereo,
                                                  AudioFrequency.Hz48000,
                                                  AudioBitsPerSample.br16Bit,
                                                  AudioBitRate.Kbps_80))
                result.Add(New LoggingAudioFormat(FileFormat.WMA,
                                                  AudioChannels.Stereo,
                                                  AudioFrequency.Hz48000,
                                                  AudioBitsPerSample.br16Bit,
                                                  AudioBitRate.Kbps_64))

                result.Add(New LoggingAudioFormat(FileFormat.WMA,
                                                  AudioChannels.Stereo,
                                                  AudioFrequency.Hz48000,
                                                  AudioBitsPerSample.br16Bit,
                                                  AudioBitRate.Kbps_48))

            ' Every entry is 48 kHz, matching what the constructor forces for OPUS. Rates go up
            ' from 32 to 128 Kbps, first stereo and then mono.
            Case FileFormat.OPUS
                result.Add(New LoggingAudioFormat(FileFormat.OPUS,
                                                  AudioChannels.Stereo,
                                                  AudioFrequency.Hz48000,
                                                  AudioBitsPerSample.br16Bit,
                                                  AudioBitRate.Kbps_32))
                result.Add(New LoggingAudioFormat(FileFormat.OPUS,
                                                  AudioChannels.Stereo,
                                                  AudioFrequency.Hz48000,
                                                  AudioBitsPerSample.br16Bit,
                                                  AudioBitRate.Kbps_48))
                result.Add(New LoggingAudioFormat(FileFormat.OPUS,
                                                  AudioChannels.Stereo,
                                                  AudioFrequency.Hz48000,
                                                  AudioBitsPerSample.br16Bit,
                                                  AudioBitRate.Kbps_64))
                result.Add(New LoggingAudioFormat(FileFormat.OPUS,
                                                  AudioChannels.Stereo,
                                                  AudioFrequency.Hz48000,
                                                  AudioBitsPerSample.br16Bit,
                                                  AudioBitRate.Kbps_96))
                result.Add(New LoggingAudioFormat(FileFormat.OPUS,
                                                  AudioChannels.Stereo,
                                                  AudioFrequency.Hz48000,
                                                  AudioBitsPerSample.br16Bit,
                                                  AudioBitRate.Kbps_128))
                ' Mono
                result.Add(New LoggingAudioFormat(FileFormat.OPUS,
                                                  AudioChannels.Mono,
                                                  AudioFrequency.Hz48000,
                                                  AudioBitsPerSample.br16Bit,
                                                  AudioBitRate.Kbps_32))
                result.Add(New LoggingAudioFormat(FileFormat.OPUS,
                                                  AudioChannels.Mono,
                                                  AudioFrequency.Hz48000,
                                                  AudioBitsPerSample.br16Bit,
                                                  AudioBitRate.Kbps_48))
                result.Add(New LoggingAudioFormat(FileFormat.OPUS,
                                                  AudioChannels.Mono,
                                                  AudioFrequency.Hz48000,
                                                  AudioBitsPerSample.br16Bit,
                                                  AudioBitRate.Kbps_64))
                result.Add(New LoggingAudioFormat(FileFormat.OPUS,
                                                  AudioChannels.Mono,
                                                  AudioFrequency.Hz48000,
                                                  AudioBitsPerSample.br16Bit,
                                                  AudioBitRate.Kbps_96))
                result.Add(New LoggingAudioFormat(FileFormat.OPUS,
                                                  AudioChannels.Mono,
                                                  AudioFrequency.Hz48000,
                                                  AudioBitsPerSample.br16Bit,
                                                  AudioBitRate.Kbps_128))

        End Select

        Return result
    End Function
    ''' <summary>
    ''' Maps a format to a display label; IMA ADPCM shares the .wav pattern with WAV, as it does in
    ''' Extension. Any undefined value, including the 0 of an unset field, gives the
    ''' unsupported-format text. The argument is ByRef but is only read.
    ''' </summary>
    Public Shared Function GetFormatDescription(ByRef format As LoggingAudioFormat.FileFormat) As String
        ___BRDebug.EnterMethod()
        Dim result As String
        Select Case format
            Case FileFormat.WAV
                result = "Linear PCM Wave (*.wav)"
            Case FileFormat.MP3
                result = "MPEG Layer 3 (*.mp3)"
            Case FileFormat.WMA
                result = "Windows Media Audio (*.wma)"
            Case FileFormat.IMAADPCM
                result = "IMA ADPCM Wave (*.wav)"
            Case FileFormat.AAC
                result = "Advanced Audio Coding (*.aac)"
            Case FileFormat.OPUS
                result = "Opus (*.opus)"
            Case Else
                result = "<unsupported format>"
        End Select
        ___BRDebug.ExitMethod(DebugMode.Normal, "Format is " & result)
        Return result
    End Function
    ''' <summary>
    ''' No return type is declared, so the method returns Object holding a String. Each label equals
    ''' the enum value × 8 / 1000, for example 16000 × 8 / 1000 = 128. brDefault has the same value
    ''' as br12000, so it takes the first case.
    ''' </summary>
    Public Shared Function AACBitrateToString(ByRef AACBitRate As AACBitRate)
        ___BRDebug.EnterMethod()
        Dim result
        Select Case AACBitRate
            Case AACBitRate.br12000
                result = 96 & " Kbps"
            Case AACBitRate.br16000
                result = 128 & " Kbps"
            Case AACBitRate.br20000
                result = 160 & " Kbps"
            Case AACBitRate.br24000
                result = 192 & " Kbps"
            Case Else
                result = "<unknown bitrate>"
        End Select
        ___BRDebug.ExitMethod(DebugMode.Normal, "Format is " & result)
        Return result
    End Function

    ''' <summary>
    ''' Built with an object initializer, so the values go straight through the properties and skip
    ''' the constructor's normalising. The result equals the first WAV entry from
    ''' GetAvailableFormats (stereo, 44.1 kHz, 16-bit, Unused).
    ''' </summary>
    Public Shared Function [Default]() As LoggingAudioFormat
        Return New LoggingAudioFormat With {.Frequency = AudioFrequency.Hz44100,
                                            .Format = FileFormat.WAV,
                                            .Channels = AudioChannels.Stereo,
                                            .BitsPerSample = AudioBitsPerSample.br16Bit,
                                            .BitRate = AudioBitRate.Unused}
    End Function

    ''' <summary>
    ''' Uses the same initializer approach. The result (OPUS, stereo, 48 kHz, 64 Kbps) equals the
    ''' third stereo OPUS catalogue entry, so its fields pass the FromString lookup.
    ''' </summary>
    Public Shared Function DefaultPreviewFormat() As LoggingAudioFormat
        ' use OPUS 48KHz by default
        Return New LoggingAudioFormat With {.Frequency = AudioFrequency.Hz48000,
                                            .Format = FileFormat.OPUS,
                                            .Channels = AudioChannels.Stereo,
                                            .BitsPerSample = AudioBitsPerSample.br16Bit,
                                            .BitRate = AudioBitRate.Kbps_64}
    End Function
    ''' <summary>
    ''' Compares all five settings field by field, returning at the first difference. Any object
    ''' that is not a LoggingAudioFormat, including Nothing, compares unequal, and two separately
    ''' built instances with the same values are equal.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim obj_LoggingAudioFormat As LoggingAudioFormat = TryCast(obj, LoggingAudioFormat)
        If obj_LoggingAudioFormat Is Nothing Then
            Return False
        Else
            If obj_LoggingAudioFormat.mFileFormat <> Me.mFileFormat Then Return False
            If obj_LoggingAudioFormat.mChannels <> Me.mChannels Then Return False
            If obj_LoggingAudioFormat.mBitsPerSample <> Me.mBitsPerSample Then Return False
            If obj_LoggingAudioFormat.mBitRate <> Me.mBitRate Then Return False
            If obj_LoggingAudioFormat.mFrequency <> Me.mFrequency Then Return False
        End If

        Return True
    End Function
    ''' <summary>
    ''' Parses the text with FromString and compares the result with Equals. When parsing yields
    ''' Nothing, Equals returns False, so unparseable or unsupported text never compares equal. The
    ''' result is an equality test, not an ordering.
    ''' </summary>
    Public Function CompareTo(ByRef FormatSerialisation As String) As Boolean
        Dim otherFormat As LoggingAudioFormat

        otherFormat = LoggingAudioFormat.FromString(FormatSerialisation)
        Return Me.Equals(otherFormat)

    End Function
    ''' <summary>
    ''' Reads the Format, Channels, Frequency, BitRate and BitsPerSample sections through
    ''' ModCommon.GetStringSection3. It returns the catalogue entry for that format whose other four
    ''' values match, or Nothing when the format does not parse or no entry matches. Each call
    ''' builds a fresh list, so the caller gets its own instance.
    ''' </summary>
    Public Shared Function FromString(ByRef strFormat As String) As LoggingAudioFormat
        Dim new_format As LoggingAudioFormat = Nothing
        Dim tmpFormat As FileFormat
        Dim new_channels As AudioChannels
        Dim new_frequency As AudioFrequency
        Dim new_bitrate As AudioBitRate
        Dim new_bitpersample As AudioBitsPerSample
        Dim new_format_object As LoggingAudioFormat

        ___BRDebug.EnterMethod(DebugMode.Maximum, strFormat)

        ' Enum.TryParse accepts a member name (case-sensitive) or a number. A number that names no
        ' member, such as 99, still parses, but GetAvailableFormats then returns an empty list and
        ' the lookup below yields Nothing.
        If Not [Enum].TryParse(Of FileFormat)(ModCommon.GetStringSection3(strFormat, "Format"), tmpFormat) Then
            ___BRDebug.ExitMethod(DebugMode.Normal, "Format not specified or not supported")
            Return new_format
        End If
        ' Val reads the leading number of each section and gives 0 when there is none. The
        ' resulting Double is converted to the enum without a range check, so an undefined value
        ' such as 22050 simply finds no catalogue match. A 0 bit rate is what matches the Unused
        ' entries of WAV and IMA ADPCM.
        new_channels = Val(ModCommon.GetStringSection3(strFormat, "Channels"))
        new_frequency = Val(ModCommon.GetStringSection3(strFormat, "Frequency"))
        new_bitrate = Val(ModCommon.GetStringSection3(strFormat, "BitRate"))
        new_bitpersample = Val(ModCommon.GetStringSection3(strFormat, "BitsPerSample"))

        ' matching format
        new_format_object = (From fmt As LoggingAudioFormat In GetAvailableFormats(tmpFormat)
                             Where fmt.Channels = new_channels AndAlso fmt.Frequency = new_frequency AndAlso
                                   fmt.BitRate = new_bitrate AndAlso fmt.BitsPerSample = new_bitpersample).FirstOrDefault
        ' Both failure paths return Nothing, so callers of FromString must test for it before use.
        If new_format_object Is Nothing Then
            ___BRDebug.ExitMethod(DebugMode.Maximum, _
                                  "Audio Format configuration is not supported")
            Return new_format
        Else
            new_format = new_format_object
            ' new_format is typed LoggingAudioFormat, so this call reaches the shadowing ToString
            ' and logs the key/value form.
            ___BRDebug.Append("Audio Format: " & new_format.ToString, _
                              DebugMode.Normal)
        End If
        ___BRDebug.ExitMethod(DebugMode.Maximum)

        Return new_format

    End Function
    ''' <summary>
    ''' Builds a display line from the format name, the frequency, fixed 16-bit text, the channels
    ''' and, for compressed formats, the rate. For example, MP3 stereo at 44100 and 128 gives MP3,
    ''' 44.1 KHz, 16-bit, Stereo, 128Kbps, and IMA ADPCM mono at 48000 gives IMA ADPCM, 48 KHz,
    ''' 16-bit, Mono.
    ''' </summary>
    Public Function ToNiceString() As String
        Dim result As String = ""
        Dim formatName As String = ""
        Dim Frequency As String = ""
        Dim Channels As String = ""
        Dim ChannelsDescription As String = ""
        Dim BitRate As String = ""
        Dim DoContinue As Boolean = True

        ___BRDebug.EnterMethod()
        ' 44100 / 1000 = 44.1 needs one decimal and 48000 / 1000 = 48 needs none. Other
        ' frequencies such as 32000 also get one decimal (32.0). FormatNumber follows the current
        ' culture, so the decimal separator can vary.
        Select Case mFrequency
            Case AudioFrequency.Hz44100
                Frequency = FormatNumber(mFrequency / 1000, 1) & " KHz"
            Case AudioFrequency.Hz48000
                Frequency = FormatNumber(mFrequency / 1000, 0) & " KHz"
            Case Else
                Frequency = FormatNumber(mFrequency / 1000, 1) & " KHz"
        End Select
        ' Any value other than Stereo, including an unset 0, shows as Mono.
        Channels = If(mChannels = AudioChannels.Stereo, "Stereo", "Mono")

        ' The upper-cased enum name serves as the label for every format except IMA ADPCM, which
        ' is renamed below.
        formatName = mFileFormat.ToString.ToUpper

        Select Case mFileFormat
            Case FileFormat.AAC
                BitRate = CInt(mBitRate) & "Kbps"
            Case FileFormat.IMAADPCM
                formatName = "IMA ADPCM"
            Case FileFormat.MP3
                BitRate = CInt(mBitRate) & "Kbps"
            Case FileFormat.OPUS
                BitRate = CInt(mBitRate) & "Kbps"
            Case FileFormat.WMA
                BitRate = CInt(mBitRate) & "Kbps"
            ' WAV leaves BitRate empty, as IMA ADPCM does, so neither gets a rate suffix in the
            ' joined text.
            Case FileFormat.WAV
                ' no bitrate
            Case Else
                ' An undefined format returns this placeholder alone, because DoContinue skips the
                ' join below.
                result = "<Unknown format>"
                DoContinue = False
        End Select

        If DoContinue Then
            result = String.Format("{0}, {1}, 16-bit, {2}", formatName, Frequency, Channels)
            If Not String.IsNullOrWhiteSpace(BitRate) Then
                result += String.Format(", {0}", BitRate)
            End If
        End If

        ___BRDebug.ExitMethod(DebugMode.Normal)
        Return result
    End Function
    ''' <summary>
    ''' Serialises the setting as key="value" pairs, for example Format="MP3" Channels="2"
    ''' BitsPerSample="16" Frequency="44100" BitRate="128". It is declared Shadows rather than
    ''' Overrides, so it runs only through a LoggingAudioFormat-typed reference; through Object, the
    ''' inherited ToString runs instead.
    ''' </summary>
    Public Shadows Function ToString() As String
        Dim result As String
        Dim stb As System.Text.StringBuilder

        ___BRDebug.EnterMethod()
        ' Any undefined format, including an unset 0, returns the placeholder text instead of
        ' key/value pairs.
        Select Case mFileFormat
            Case FileFormat.WAV, FileFormat.IMAADPCM, FileFormat.MP3, FileFormat.WMA, FileFormat.AAC, FileFormat.OPUS
            Case Else
                ___BRDebug.ExitMethod("<Unknown format>")
                Return "<Unknown format>"
        End Select

        stb = New System.Text.StringBuilder("")
        ' Channels and frequency are written as numbers, which avoids the alias names that share
        ' their values. BitsPerSample is always written as 16, whatever the field holds.
        stb.Append(String.Format("Format=""{0}"" Channels=""{1}"" BitsPerSample=""16"" Frequency=""{2}""", _
                                  mFileFormat.ToString.ToUpper, _
                                  CInt(mChannels), _
                                  CInt(mFrequency)))

        ' Only compressed formats get a BitRate pair. WAV and IMA ADPCM omit it, and their
        ' catalogue entries carry Unused (0).
        Select Case mFileFormat
            Case FileFormat.MP3, FileFormat.WMA, FileFormat.AAC, FileFormat.OPUS
                stb.Append(String.Format(" BitRate=""{0}""", _
                                                CInt(mBitRate)))
        End Select
        result = stb.ToString

        ___BRDebug.ExitMethod(DebugMode.Normal, "Format is " & result)
        Return result
    End Function

    ''' <summary>
    ''' The setters store values as given, with no checks or normalising, so a combination set here
    ''' may not exist in the catalogue and may then fail the FromString lookup after a round trip.
    ''' </summary>
    Public Property Format() As LoggingAudioFormat.FileFormat
        Get
            Format = mFileFormat
        End Get
        Set(value As LoggingAudioFormat.FileFormat)
            mFileFormat = value
        End Set
    End Property
    Public Property Channels() As LoggingAudioFormat.AudioChannels
        Get
            Channels = mChannels
        End Get
        Set(value As LoggingAudioFormat.AudioChannels)
            mChannels = value
        End Set
    End Property

    Public Property BitsPerSample() As LoggingAudioFormat.AudioBitsPerSample
        Get
            BitsPerSample = mBitsPerSample
        End Get
        Set(value As LoggingAudioFormat.AudioBitsPerSample)
            mBitsPerSample = value
        End Set
    End Property
    Public Property BitRate() As LoggingAudioFormat.AudioBitRate
        Get
            BitRate = mBitRate
        End Get
        Set(value As LoggingAudioFormat.AudioBitRate)
            mBitRate = value
        End Set
    End Property

    Public Property Frequency() As LoggingAudioFormat.AudioFrequency
        Get
            Frequency = mFrequency
        End Get
        Set(value As LoggingAudioFormat.AudioFrequency)
            mFrequency = value
        End Set
    End Property

    ''' <summary>
    ''' Both WAV and IMA ADPCM give .wav, and an undefined format gives an empty string.
    ''' </summary>
    Public ReadOnly Property Extension() As String
        Get
            Select Case mFileFormat
                Case FileFormat.WAV
                    Extension = ".wav"
                Case FileFormat.MP3
                    Extension = ".mp3"
                Case FileFormat.WMA
                    Extension = ".wma"
                Case FileFormat.AAC
                    Extension = ".aac"
                Case FileFormat.IMAADPCM
                    Extension = ".wav"
                Case FileFormat.OPUS
                    Extension = ".opus"
                Case Else
                    Extension = ""
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Returns how long linear PCM at this setting can run before its byte count reaches the
    ''' constant: the constant divided by the frequency, then by the bytes per sample frame (bits ×
    ''' channels / 8). For 44100 Hz 16-bit stereo, 4294966272 / 44100 / 4 ≈ 24348 seconds, about 6 h
    ''' 46 min. A frequency or channel count of 0 makes the Double division yield infinity, which
    ''' TimeSpan.FromSeconds rejects with an exception.
    ''' </summary>
    Public Shared Function LinearPCMMaxTimeAllowed(ByRef format As LoggingAudioFormat) As TimeSpan
        Return TimeSpan.FromSeconds(4294966272 / format.Frequency / ((format.BitsPerSample * format.Channels) / 8.0))
    End Function
    ''' <summary>
    ''' Computes bytes per second (frequency × bits × channels / 8, passed through CLng) times the
    ''' span's absolute length, so a negative span counts as positive. For 44100 Hz 16-bit stereo,
    ''' 176400 B/s × 2.5 s = 441000 bytes. The Double product is rounded to a whole Long on return.
    ''' </summary>
    Public Shared Function LinearPCMBytesFromTimeSpan(ByRef span As TimeSpan, ByRef format As LoggingAudioFormat) As Long

        Return CLng(format.Frequency * ((format.BitsPerSample * format.Channels) / 8)) * span.Duration.TotalSeconds
    End Function
    ''' <summary>
    ''' Estimates the size of a recording of the given length as a per-second byte rate chosen by
    ''' format, times 60 × minutes. MP3 at 128 Kbps gives 16000 B/s, so one minute gives 960000
    ''' bytes. WAV at 48000 Hz 16-bit stereo gives 48000 × 2 × 2 = 192000 B/s, and an undefined
    ''' format gives 0.
    ''' </summary>
    Public Function GetAudioFormatByteCount(ByRef minutes As Double) As Long
        Dim result As Long = 0

        Select Case mFileFormat
            Case FileFormat.WAV
                ' data rate byte/s
                result = mFrequency * (mBitsPerSample / 8) * mChannels
            Case FileFormat.AAC
                ' data rate byte/s
                result = (mBitRate * 1000) / 8
            Case FileFormat.MP3
                ' data rate byte/s
                result = (mBitRate * 1000) / 8

            Case FileFormat.WMA
                result = (mBitRate * 1000) / 8
            ' IMA ADPCM is estimated at a quarter of the equivalent PCM rate, so 44100 Hz 16-bit
            ' stereo gives 176400 / 4 = 44100 B/s.
            Case FileFormat.IMAADPCM
                result = mFrequency * (mBitsPerSample / 8) * mChannels
                result /= 4
            Case FileFormat.OPUS
                result = (mBitRate * 1000) / 8
        End Select

        ' The Double product is rounded to a Long on assignment. minutes is ByRef but only read,
        ' and a fraction such as 0.5 gives half a minute's bytes.
        result = result * (60 * minutes)

        Return result
    End Function

End Class
