''' <summary>
''' Checks the text form of audio formats. For every family, each available format's ToString text
''' must start with the family name, parse back through FromString into an equal format, and print
''' the same text again. Text naming an unknown family, a lowercase family name, an unlisted MP3 bit
''' rate, or an empty string must parse to Nothing.
''' </summary>
Public Class LoggingAudioFormatTests

    <Theory>
    <InlineData(LoggingAudioFormat.FileFormat.WAV)>
    <InlineData(LoggingAudioFormat.FileFormat.IMAADPCM)>
    <InlineData(LoggingAudioFormat.FileFormat.MP3)>
    <InlineData(LoggingAudioFormat.FileFormat.WMA)>
    <InlineData(LoggingAudioFormat.FileFormat.AAC)>
    <InlineData(LoggingAudioFormat.FileFormat.OPUS)>
    Public Sub EveryFormatOfAFamilyReadsBackFromItsText(family As LoggingAudioFormat.FileFormat)
        Dim formats = LoggingAudioFormat.GetAvailableFormats(family)
        Assert.NotEmpty(formats)
        For Each candidate In formats
            Dim text = candidate.ToString()
            Assert.StartsWith("Format=""" & family.ToString() & """", text)
            Dim back = LoggingAudioFormat.FromString(text)
            Assert.NotNull(back)
            ' Equality and a second ToString both have to match, so no field is lost or altered by
            ' the round trip.
            Assert.True(candidate.Equals(back), text)
            Assert.Equal(text, back.ToString())
        Next
    End Sub

    <Fact>
    Public Sub UnknownFormatsAndCombinationsAreRefused()
        Assert.Null(LoggingAudioFormat.FromString("Format=""FLAC"" Channels=""2"" BitsPerSample=""16"" Frequency=""44100"""))
        ' Family names are matched case-sensitively: "mp3" is refused where "MP3" is accepted.
        Assert.Null(LoggingAudioFormat.FromString("Format=""mp3"" Channels=""2"" BitsPerSample=""16"" Frequency=""44100"" BitRate=""128"""))
        ' 129 is not one of the listed MP3 bit rates, so the whole combination is refused.
        Assert.Null(LoggingAudioFormat.FromString("Format=""MP3"" Channels=""2"" BitsPerSample=""16"" Frequency=""44100"" BitRate=""129"""))
        Assert.Null(LoggingAudioFormat.FromString(""))
    End Sub

End Class
