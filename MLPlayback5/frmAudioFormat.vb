' A dialog for choosing an audio recording format: file format, sample frequency, mono or stereo,
' and bit rate. Each choice narrows the next. The format picks the frequency list, and the format,
' frequency and channel count pick the bit rates. The Format property moves a LoggingAudioFormat
' in and out of the controls, and mFormat carries a preset value until the form is shown. Formats
' passed to DisableFormat are left out of the format list until EnableFormat brings them back.
Imports GaldeLio.MLCore5

Public Class frmAudioFormat

    ''' <summary>
    ''' Formats hidden from the format combo; DisplayFormats reads this each time it rebuilds the
    ''' list.
    ''' </summary>
    Private mDisabledFormats As List(Of LoggingAudioFormat.FileFormat) = New List(Of LoggingAudioFormat.FileFormat)
    ''' <summary>
    ''' The value applied to the controls in the Shown handler, so a caller can preset Format before
    ''' showing the dialog.
    ''' </summary>
    Private mFormat As LoggingAudioFormat = LoggingAudioFormat.Default

    ''' <summary>
    ''' Duplicates are ignored, so each format appears here at most once. Rebuilding the list clears
    ''' the format selection, so call this before setting Format.
    ''' </summary>
    Public Sub DisableFormat(ByVal Format As LoggingAudioFormat.FileFormat)
        For Each Item In mDisabledFormats
            If Item = Format Then Exit Sub
        Next
        mDisabledFormats.Add(Format)
        OnFormatChanged(True, False, False)
    End Sub

    ''' <summary>
    ''' Walks backwards so RemoveAt never shifts an index not yet visited. Every copy of the format
    ''' is removed, and a format that was never disabled leaves the list unchanged.
    ''' </summary>
    Public Sub EnableFormat(ByVal Format As LoggingAudioFormat.FileFormat)
        For i As Integer = mDisabledFormats.Count - 1 To 0 Step -1
            If mDisabledFormats(i) = Format Then
                mDisabledFormats.RemoveAt(i)
            End If
        Next
        OnFormatChanged(True, False, False)
    End Sub


    ''' <summary>
    ''' The order matters: the frequency list depends on the selected format, and the bit rate list
    ''' reads the selected format, frequency and channel count. Layout is suspended so the controls
    ''' are rearranged only once.
    ''' </summary>
    Private Sub OnFormatChanged(ByVal showFormats As Boolean, ByVal showFreq As Boolean, ByVal showBitRates As Boolean)
        SuspendLayout()
        If showFormats Then DisplayFormats()
        If showFreq Then DisplayFrequencies()
        If showBitRates Then DisplayBitRates()
        ResumeLayout()
    End Sub


    ''' <summary>
    ''' The getter builds a new object from the current control state on every read. The setter
    ''' pushes a value into the controls.
    ''' </summary>
    Public Property Format As LoggingAudioFormat
        Get
            Const METHOD_NAME As String = NameOf(Format)
            ___BRDebug.EnterMethod2(DebugMode.Normal, "", METHOD_NAME, "D:\Developer\Repos\MyriadLogging5\Shared\frmAudioFormat.vb", 63)

            ' DisplayFormats clears the selection with -1, so a dialog where no format has been
            ' picked reads as Nothing.
            If Val(cboFormat.SelectedValue) <= 0 Then
                Return Nothing
            End If

            Dim retVal As New LoggingAudioFormat
            ' The sample size is always 16 bits; the dialog has no control for it.
            retVal.BitsPerSample = 16
            retVal.Channels = IIf(optStereo.Checked, 2, 1)
            retVal.Format = cboFormat.SelectedValue
            retVal.Frequency = cboFrequency.SelectedValue

            ' Wave and Broadcast Wave are stored uncompressed, so any hidden bit rate selection is
            ' ignored for them.
            If retVal.Format = LoggingAudioFormat.FileFormat.BroadcastWave Or
               retVal.Format = LoggingAudioFormat.FileFormat.Wave Then
                retVal.BitRate = LoggingAudioFormat.AudioBitRate.Uncompressed
            Else
                retVal.BitRate = cboBitRate.SelectedValue
            End If

            ___BRDebug.ExitMethod2(DebugMode.Normal, "Format is " & retVal.ToString(), METHOD_NAME, "D:\Developer\Repos\MyriadLogging5\Shared\frmAudioFormat.vb", 79)
            Return retVal

        End Get
        Set(value As LoggingAudioFormat)
            Const METHOD_NAME As String = NameOf(Format)
            ___BRDebug.EnterMethod2(DebugMode.Normal, "Value is " & If(value Is Nothing, "Nothing", value.ToString()), METHOD_NAME, "D:\Developer\Repos\MyriadLogging5\Shared\frmAudioFormat.vb", 84)

            ' All three lists are rebound before the selections below, so those selections land on
            ' fresh lists.
            OnFormatChanged(True, True, True)
            If value Is Nothing Then
                cboFormat.SelectedValue = "-1"

            Else
                ' check stereo or mono
                If value.Channels = LoggingAudioFormat.AudioChannels.Stereo Then
                    optStereo.Checked = True
                Else
                    optMono.Checked = True
                End If

                ' The enum values are converted to Integer to match the Item1 values bound as
                ' ValueMember. The format is selected first because that raises cboFormat's
                ' SelectedIndexChanged handler, which rebuilds the frequency and bit rate lists
                ' for the new format. The frequency and bit rate are then picked from those lists.
                cboFormat.SelectedValue = CInt(Val(value.Format))
                cboFrequency.SelectedValue = CInt(Val(value.Frequency))
                cboBitRate.SelectedValue = CInt(Val(value.BitRate))

                If value.Format = LoggingAudioFormat.FileFormat.BroadcastWave Or
                    value.Format = LoggingAudioFormat.FileFormat.Wave Then
                    cboBitRate.Visible = False
                    lblBitRate.Visible = False
                Else
                    cboBitRate.Visible = True
                    lblBitRate.Visible = True

                End If
                lblBitRate.Invalidate()
                ' MIDI keeps the same rule as cboFormat_SelectedIndexChanged: it is forced to
                ' stereo and the channel choice is locked.
                If value.Format = LoggingAudioFormat.FileFormat.Midi Then
                    optStereo.Checked = True
                    optStereo.Enabled = False
                    optMono.Enabled = False
                Else
                    optStereo.Enabled = True
                    optMono.Enabled = True

                End If
            End If
            mFormat = value
            ___BRDebug.ExitMethod2(DebugMode.Normal, "", METHOD_NAME, "D:\Developer\Repos\MyriadLogging5\Shared\frmAudioFormat.vb", 131)
        End Set
    End Property

    Private Sub DisplayFormats()
        Const METHOD_NAME As String = NameOf(DisplayFormats)
        ___BRDebug.EnterMethod2(DebugMode.Normal, "", METHOD_NAME, "D:\Developer\Repos\MyriadLogging5\Shared\frmAudioFormat.vb", 137)

        ' Entries follow enum value order. For example, if MIDI has been disabled, every other
        ' format is listed and MIDI is not. Each entry pairs the numeric value with its
        ' description, so the combo shows the text and returns the number.
        Dim formats As Array = [Enum].GetValues(GetType(LoggingAudioFormat.FileFormat))
        Dim list As List(Of Tuple(Of Integer, String))
        list = New List(Of Tuple(Of Integer, String))

        For Each Item As Integer In formats
            Dim disabled As Boolean = False
            For Each d In mDisabledFormats
                If d = Item Then
                    disabled = True
                    Exit For
                End If
            Next
            If Not disabled Then list.Add(New Tuple(Of Integer, String)(Item, LoggingAudioFormat.GetFormatDescription(Item)))
        Next
        With cboFormat
            .DisplayMember = "Item2"
            .ValueMember = "Item1"
            .DataSource = list
            .SelectedValue = -1
        End With
        ___BRDebug.ExitMethod2(DebugMode.Normal, "", METHOD_NAME, "D:\Developer\Repos\MyriadLogging5\Shared\frmAudioFormat.vb", 166)
    End Sub

    Private Sub DisplayBitRates()
        Const METHOD_NAME As String = NameOf(DisplayBitRates)
        ___BRDebug.EnterMethod2(DebugMode.Normal, "", METHOD_NAME, "D:\Developer\Repos\MyriadLogging5\Shared\frmAudioFormat.vb", 172)

        ' The current bit rate is saved so it can be reselected after rebinding, when the new list
        ' still contains it.
        Dim curBitRate As Integer = cboBitRate.SelectedValue

        Dim selectedFrequency As Tuple(Of Integer, String) = TryCast(cboFrequency.SelectedItem, Tuple(Of Integer, String))
        ' With no frequency selected, nothing below runs, so neither the bit rates nor the control
        ' visibility change.
        If selectedFrequency IsNot Nothing Then
            Dim list As New List(Of Tuple(Of Integer, String))
            Dim freq As Integer = selectedFrequency.Item1
            Dim channels As Integer
            If optStereo.Checked Then
                channels = 2
            Else
                channels = 1
            End If
            Dim bindBitRates As Boolean = True
            Select Case cboFormat.SelectedValue
                ' The uncompressed formats keep the frequency and channel controls but need no bit
                ' rate list.
                Case LoggingAudioFormat.FileFormat.BroadcastWave, LoggingAudioFormat.FileFormat.Wave
                    cboBitRate.Visible = False
                    lblBitRate.Visible = False
                    cboFrequency.Visible = True
                    lblFrequency.Visible = True
                    optStereo.Visible = True
                    optMono.Visible = True
                    lblSampleSizeCap.Visible = True
                    lblSampleSize.Visible = True
                    bindBitRates = False
                Case LoggingAudioFormat.FileFormat.Mpeg3
                    Dim avail As List(Of LoggingAudioFormat) = LoggingAudioFormat.GetAvailableFormats(LoggingAudioFormat.FileFormat.Mpeg3)
                    ' Keeps entries matching the chosen frequency and channel count, sorted by bit
                    ' rate. Distinct relies on Tuple's value equality. For example, entries at
                    ' 128, 128 and 192 become two items, "128 Kbps" and "192 Kbps".
                    list.AddRange((From f In avail Where f.Frequency = freq AndAlso f.Channels = channels Order By f.BitRate Select New Tuple(Of Integer, String)(f.BitRate, f.BitRate & " Kbps")).Distinct)
                Case LoggingAudioFormat.FileFormat.Midi
                    Dim avail As List(Of LoggingAudioFormat) = LoggingAudioFormat.GetAvailableFormats(LoggingAudioFormat.FileFormat.Midi)
                    list.AddRange((From f In avail Where f.Frequency = freq AndAlso f.Channels = channels Order By f.BitRate Select New Tuple(Of Integer, String)(f.BitRate, f.BitRate & " Kbps")).Distinct)
                Case LoggingAudioFormat.FileFormat.VorbisOgg
                    Dim avail As List(Of LoggingAudioFormat) = LoggingAudioFormat.GetAvailableFormats(LoggingAudioFormat.FileFormat.VorbisOgg)
                    list.AddRange((From f In avail Where f.Frequency = freq AndAlso f.Channels = channels Order By f.BitRate Select New Tuple(Of Integer, String)(f.BitRate, f.BitRate & " Kbps")).Distinct)
                Case LoggingAudioFormat.FileFormat.WindowsMedia
                    Dim avail As List(Of LoggingAudioFormat) = LoggingAudioFormat.GetAvailableFormats(LoggingAudioFormat.FileFormat.WindowsMedia)
                    list.AddRange((From f In avail Where f.Frequency = freq AndAlso f.Channels = channels Order By f.BitRate Select New Tuple(Of Integer, String)(f.BitRate, f.BitRate & " Kbps")).Distinct)
                ' Reached when no format is selected, for example after the format list has been
                ' rebuilt. Every detail control is then hidden.
                Case Else
                    cboBitRate.Visible = False
                    lblBitRate.Visible = False
                    cboFrequency.Visible = False
                    lblFrequency.Visible = False
                    optStereo.Visible = False
                    optMono.Visible = False
                    lblSampleSizeCap.Visible = False
                    lblSampleSize.Visible = False
                    bindBitRates = False


            End Select
            If bindBitRates Then
                With cboBitRate
                    .DisplayMember = "Item2"
                    .ValueMember = "Item1"
                    .DataSource = list
                    ' If the saved rate is not in the new list, nothing is selected, and the
                    ' fallback below applies.
                    .SelectedValue = curBitRate
                    cboBitRate.Visible = True
                    lblBitRate.Visible = True
                    cboFrequency.Visible = True
                    lblFrequency.Visible = True
                    optStereo.Visible = True
                    optMono.Visible = True
                    lblSampleSizeCap.Visible = True
                    lblSampleSize.Visible = True

                End With
            End If

            ' When the list holds items but none is selected, 128 is chosen as the default.
            ' This also runs when binding was skipped,
            ' against whatever list is still bound.
            If cboBitRate.Items.Count > 0 AndAlso cboBitRate.SelectedIndex < 0 Then cboBitRate.SelectedValue = 128

            ___BRDebug.ExitMethod2(DebugMode.Normal, "", METHOD_NAME, "D:\Developer\Repos\MyriadLogging5\Shared\frmAudioFormat.vb", 265)
        End If

    End Sub


    Private Sub DisplayFrequencies()
        Const METHOD_NAME As String = NameOf(DisplayFrequencies)
        ___BRDebug.EnterMethod2(DebugMode.Normal, "", METHOD_NAME, "D:\Developer\Repos\MyriadLogging5\Shared\frmAudioFormat.vb", 271)

        Dim list As New List(Of Tuple(Of Integer, String))

        With list
            ' Windows Media gets only 48 kHz; every other format also gets 44.1 kHz.
            If cboFormat.SelectedValue <> LoggingAudioFormat.FileFormat.WindowsMedia Then .Add(New Tuple(Of Integer, String)(44100, "44.1 KHz"))
            .Add(New Tuple(Of Integer, String)(48000, "48 KHz"))
        End With
        With cboFrequency
            .DisplayMember = "Item2"
            .ValueMember = "Item1"
            .DataSource = list
            ' A single choice leaves nothing to pick. For Windows Media the list holds one item,
            ' so the combo is disabled.
            cboFrequency.Enabled = cboFrequency.Items.Count > 1
        End With
        ___BRDebug.ExitMethod2(DebugMode.Normal, "", METHOD_NAME, "D:\Developer\Repos\MyriadLogging5\Shared\frmAudioFormat.vb", 290)
    End Sub

    Private Sub cboFormat_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboFormat.SelectedIndexChanged
        Const METHOD_NAME As String = NameOf(cboFormat_SelectedIndexChanged)
        ___BRDebug.EnterMethod2(DebugMode.Normal, "", METHOD_NAME, "D:\Developer\Repos\MyriadLogging5\Shared\frmAudioFormat.vb", 296)

        ' With no format chosen, or with MIDI, stereo is forced and both options are locked.
        ' Otherwise the user may choose either.
        If cboFormat.SelectedValue <= 0 OrElse cboFormat.SelectedValue = LoggingAudioFormat.FileFormat.Midi Then
            optStereo.Checked = True
            optMono.Enabled = False
            optStereo.Enabled = False
        Else
            optMono.Enabled = True
            optStereo.Enabled = True
        End If

        ' The format list is not rebuilt here, because rebuilding it would clear the selection
        ' that raised this event.
        OnFormatChanged(False, True, True)
        ___BRDebug.ExitMethod2(DebugMode.Normal, "", METHOD_NAME, "D:\Developer\Repos\MyriadLogging5\Shared\frmAudioFormat.vb", 313)
    End Sub

    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click
        If Not Val(cboFormat.SelectedValue > 0 AndAlso
                cboFormat.SelectedValue <> LoggingAudioFormat.FileFormat.BroadcastWave AndAlso
            cboFormat.SelectedValue <> LoggingAudioFormat.FileFormat.Wave) = 0 AndAlso
            cboFormat.SelectedValue <> LoggingAudioFormat.FileFormat.WindowsMedia AndAlso
            Val(cboBitRate.SelectedValue) <= 0 Then
            ' A temporary topmost owner brings the message box to the front. The Using block
            ' disposes that owner afterwards.
            Using f As New Form With {.TopMost = True}
                MessageBox.Show(f, "Please select a bitrate.", My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End Using

        Else
            ' Setting DialogResult closes a modal dialog; the caller then reads Format.
            Me.DialogResult = DialogResult.OK
        End If


    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        Me.DialogResult = DialogResult.Cancel
    End Sub

    ''' <summary>
    ''' Bit rates are filtered by frequency, so they are rebuilt whenever the frequency changes.
    ''' </summary>
    Private Sub cboFrequency_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboFrequency.SelectedIndexChanged
        OnFormatChanged(False, False, True)
    End Sub

    ''' <summary>
    ''' Escape cancels the dialog the same way the Cancel button does.
    ''' </summary>
    Private Sub frmAudioFormat_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp
        If e.KeyCode = Keys.Escape Then
            Me.DialogResult = DialogResult.Cancel
        End If
    End Sub

    ''' <summary>
    ''' Switching between the two options fires both this handler and optMono's, so the bit rate
    ''' list may be rebuilt twice in a row.
    ''' </summary>
    Private Sub optStereo_CheckedChanged(sender As Object, e As EventArgs) Handles optStereo.CheckedChanged
        OnFormatChanged(False, False, True)
    End Sub

    Private Sub optMono_CheckedChanged(sender As Object, e As EventArgs) Handles optMono.CheckedChanged
        OnFormatChanged(False, False, True)
    End Sub

    ''' <summary>
    ''' Reapplies the stored value once the form is visible. If Format was never set, this applies
    ''' LoggingAudioFormat.Default.
    ''' </summary>
    Private Sub frmAudioFormat_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Format = mFormat
    End Sub

    ''' <summary>
    ''' After the designer controls are created, the disabled list starts out empty.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        mDisabledFormats = New List(Of LoggingAudioFormat.FileFormat)
    End Sub
End Class
