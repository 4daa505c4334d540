Imports System.Windows.Forms

Public Class AudioFormatDialogTests

    ''' <summary>
    ''' Finds a control by name anywhere in the dialog's nested controls, since searchAllChildren is
    ''' True; Single throws if no control or more than one control has that name.
    ''' </summary>
    Private Shared Function Combo(dlg As Form, name As String) As ComboBox
        Return DirectCast(dlg.Controls.Find(name, True).Single, ComboBox)
    End Function

    ''' <summary>
    ''' Reads a combo's items as tuples whose first element is the integer value. The cast fails if
    ''' the dialog fills a combo with any other item type.
    ''' </summary>
    Private Shared Function Values(combo As ComboBox) As Integer()
        Return combo.Items.Cast(Of Tuple(Of Integer, String)).Select(Function(t) t.Item1).ToArray
    End Function

    <Fact>
    Public Sub OffersWhatTheFormatsOfferButTheDisabledOnes()
        Using dlg As New frmAudioFormat
            dlg.DisableFormat(LoggingAudioFormat.FileFormat.AAC)
            dlg.DisableFormat(LoggingAudioFormat.FileFormat.WMA)
            Dim mp3 As New LoggingAudioFormat(LoggingAudioFormat.FileFormat.MP3, LoggingAudioFormat.AudioChannels.Stereo, LoggingAudioFormat.AudioFrequency.Hz48000, LoggingAudioFormat.AudioBitsPerSample.br16Bit, LoggingAudioFormat.AudioBitRate.Kbps_192)

            dlg.Format = mp3

            ' With AAC and WMA disabled, the format combo must hold exactly the four other
            ' formats. Sorting first makes the check ignore the order the dialog lists them in.
            Assert.Equal({CInt(LoggingAudioFormat.FileFormat.WAV), CInt(LoggingAudioFormat.FileFormat.MP3), CInt(LoggingAudioFormat.FileFormat.IMAADPCM), CInt(LoggingAudioFormat.FileFormat.OPUS)}, Values(Combo(dlg, "cboFormat")).OrderBy(Function(v) v).ToArray)
            ' The expected bitrates are the ones GetAvailableFormats gives for MP3 at 48000 Hz
            ' stereo, in ascending order. The dialog's own list is not sorted before the compare,
            ' so it must already be ascending.
            Dim offered = LoggingAudioFormat.GetAvailableFormats(LoggingAudioFormat.FileFormat.MP3).Where(Function(f) f.Frequency = 48000 AndAlso f.Channels = LoggingAudioFormat.AudioChannels.Stereo).Select(Function(f) CInt(f.BitRate)).OrderBy(Function(v) v)
            Assert.Equal(offered, Values(Combo(dlg, "cboBitRate")))
            Assert.Equal(mp3.ToString, dlg.Format.ToString)

            Dim wav = LoggingAudioFormat.Default
            ' Switching to LoggingAudioFormat.Default must leave the bit-rate combo empty, and
            ' Format must still read back as that format.
            dlg.Format = wav
            Assert.Empty(Combo(dlg, "cboBitRate").Items)
            Assert.Equal(wav.ToString, dlg.Format.ToString)
        End Using
    End Sub

    <Fact>
    Public Sub TheChosenBitrateStaysWhenTheFrequencyChanges()
        Using dlg As New frmAudioFormat
            dlg.Format = New LoggingAudioFormat(LoggingAudioFormat.FileFormat.MP3, LoggingAudioFormat.AudioChannels.Stereo, LoggingAudioFormat.AudioFrequency.Hz48000, LoggingAudioFormat.AudioBitsPerSample.br16Bit, LoggingAudioFormat.AudioBitRate.Kbps_192)

            ' Choosing 44100 in the frequency combo must change Format's frequency. The 192 kbps
            ' bitrate picked before must stay selected after the change.
            Combo(dlg, "cboFrequency").SelectedValue = 44100

            Assert.Equal(LoggingAudioFormat.AudioFrequency.Hz44100, dlg.Format.Frequency)
            Assert.Equal(LoggingAudioFormat.AudioBitRate.Kbps_192, dlg.Format.BitRate)
        End Using
    End Sub

End Class
