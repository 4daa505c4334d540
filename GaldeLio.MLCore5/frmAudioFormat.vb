' A dialog for choosing a logging audio format: a file format, mono or stereo, a sample rate and a
' bitrate, drawn from the combinations GetAvailableFormats returns. The lists cascade. The format
' choice drives the frequency list, and format, frequency and channel count together drive the
' bitrate list. OnFormatChanged rebuilds only the lists it is asked for, inside one layout
' suspension. The Format setter rebuilds every list before selecting values, and the Shown handler
' applies the stored mFormat once the form is displayed.
Imports GaldeLio.MLCore5
Imports GaldeLio.MLCore5.LoggingAudioFormat

Public Class frmAudioFormat
	''' <summary>
	''' Formats kept out of the format combo. DisableFormat never adds a format twice, so one
	''' EnableFormat call removes it.
	''' </summary>
	Private mDisabledFormats As New List(Of FileFormat)
	''' <summary>
	''' The value last given to the Format setter, which may be Nothing. The Shown handler applies
	''' it to the controls.
	''' </summary>
	Private mFormat As LoggingAudioFormat = LoggingAudioFormat.Default()

	Public Sub DisableFormat(ByVal Format As FileFormat)
		' A format that is already disabled returns early, so the list is not rebuilt for nothing.
		For Each f As FileFormat In mDisabledFormats
			If f = Format Then Exit Sub
		Next

		mDisabledFormats.Add(Format)
		OnFormatChanged(True, False, False)
	End Sub

	Public Sub EnableFormat(ByVal Format As FileFormat)
		' This MUST work backwards!
		For i As Integer = mDisabledFormats.Count - 1 To 0 Step -1
			If mDisabledFormats(i) = Format Then mDisabledFormats.RemoveAt(i)
		Next

		OnFormatChanged(True, False, False)
	End Sub

	''' <summary>
	''' Lists are rebuilt in the order formats, frequencies, bitrates, because each later list reads
	''' the selection in the combos before it.
	''' </summary>
	Private Sub OnFormatChanged(ByVal showFormats As Boolean, ByVal showFreq As Boolean, ByVal showBitRates As Boolean)
		Me.SuspendLayout()

		If showFormats Then DisplayFormats()
		If showFreq Then DisplayFrequencies()
		If showBitRates Then DisplayBitRates()

		Me.ResumeLayout()
	End Sub

	Public Property Format() As LoggingAudioFormat
		Get
			EnterMethod2(DebugMode.Normal, "")

			' A value of zero or less means no format is chosen, so Nothing is returned rather
			' than a partial format.
			If Val(cboFormat.SelectedValue) <= 0 Then
				Return Nothing
			End If

			Dim f As New LoggingAudioFormat
			' The sample size is always 16 bits; no control on the form sets it.
			f.BitsPerSample = LoggingAudioFormat.AudioBitsPerSample._16b
			f.Channels = CType(IIf(optStereo.Checked, 2, 1), LoggingAudioFormat.AudioChannels)
			f.Format = CType(cboFormat.SelectedValue, LoggingAudioFormat.FileFormat)
			f.Frequency = CType(cboFrequency.SelectedValue, LoggingAudioFormat.AudioFrequency)

			' WAV and IMA ADPCM carry no bitrate, and their bitrate list is empty.
			If cboBitRate.Items.Count = 0 Then
				f.BitRate = LoggingAudioFormat.AudioBitRate.Unused
			Else
				f.BitRate = CType(cboBitRate.SelectedValue, LoggingAudioFormat.AudioBitRate)
			End If

			ExitMethod2(DebugMode.Normal, "Format is " & f.ToString)
			Return f
		End Get
		Set(ByVal value As LoggingAudioFormat)
			EnterMethod2(DebugMode.Normal, "Value is " + If(value Is Nothing, "Nothing", value.ToString))
			' The lists are rebuilt first so the SelectedValue assignments below have items to
			' match.
			OnFormatChanged(True, True, True)

			If value Is Nothing Then
				cboFormat.SelectedValue = "-1"
			Else
				If value.Channels = LoggingAudioFormat.AudioChannels._Stereo Then
					optStereo.Checked = True
				Else
					optMono.Checked = True
				End If

				' Selecting the format fires cboFormat_SelectedIndexChanged, which rebuilds the
				' frequency and bitrate lists before the next two lines select from them.
				' CInt(Val(...)) turns each enum into the integer used as the Item1 value member.
				cboFormat.SelectedValue = CInt(Val(value.Format))
				cboFrequency.SelectedValue = CInt(Val(value.Frequency))
				cboBitRate.SelectedValue = CInt(Val(value.BitRate))

				lblBitRate.Invalidate()

				' A format offered in stereo only is locked to stereo, matching the rule in
				' cboFormat_SelectedIndexChanged.
				If Not OffersMono(value.Format) Then
					optStereo.Checked = True
					optStereo.Enabled = False
					optMono.Enabled = False
				Else
					optStereo.Enabled = True
					optMono.Enabled = True
				End If
			End If

			' The given value is stored, including Nothing, not a value read back from the
			' controls.
			mFormat = value

			ExitMethod2(DebugMode.Normal, "")
		End Set
	End Property

	Private Sub DisplayFormats()
		EnterMethod2(DebugMode.Normal, "")

		' Casting the enum's values to Integer() lets Distinct drop names that share a number.
		' Formats with no available combinations are left out.
		Dim formats As Integer() = CType([Enum].GetValues(GetType(LoggingAudioFormat.FileFormat)), Integer()).Distinct.Where(Function(v) GetAvailableFormats(CType(v, FileFormat)).Count > 0).ToArray
		Dim displayFormats As New List(Of Tuple(Of Integer, String))
		Dim isDisabled As Boolean

		' Get the available formats
		For Each Format As Integer In formats
			isDisabled = False
			For Each disabledFormat As FileFormat In mDisabledFormats
				If CInt(disabledFormat) = Format Then
					isDisabled = True
					Exit For
				End If
			Next
			If Not isDisabled Then _
				displayFormats.Add(New Tuple(Of Integer, String)(Format, LoggingAudioFormat.GetFormatDescription(CType(Format, FileFormat))))
		Next

		Try
			With cboFormat
				.DisplayMember = "Item2"
				.ValueMember = "Item1"
				.DataSource = displayFormats
				' -1 matches no Item1, so the combo starts with no format selected.
				.SelectedValue = -1
			End With

		Catch ex As Exception
			ExceptionCaught(ex)

		End Try

		ExitMethod2(DebugMode.Normal, "")
	End Sub

	Private Sub DisplayBitRates()
		EnterMethod2(DebugMode.Normal, "")
		' The current rate is saved before the list is rebound, so it can be reselected if the new
		' list still holds it.
		Dim savedRate As Integer = CInt(cboBitRate.SelectedValue)

		Dim f As Tuple(Of Integer, String) = TryCast(cboFrequency.SelectedItem, Tuple(Of Integer, String))

		' With no frequency item, the bitrate list and control visibility stay as they were.
		If f Is Nothing Then
			' No freq selected, so we have no ides what format to display.
			Exit Sub
		End If

		Dim displayFormats As New List(Of Tuple(Of Integer, String))
		Dim frequency As Integer = f.Item1
		Dim channels As Integer
		Dim ratesListed As Boolean = False
		If optStereo.Checked Then channels = 2 Else channels = 1

		' When the selected format has no combinations, for example when none is selected, the
		' frequency, channel and bitrate controls are hidden.
		If GetAvailableFormats(CType(Val(cboFormat.SelectedValue), FileFormat)).Count > 0 Then
			' Only rates that exist for this format at the chosen frequency and channel count are
			' listed. Distinct drops repeats. WAV and IMA ADPCM have none, and their list stays
			' empty and hidden.
			Dim formats As List(Of LoggingAudioFormat) = GetAvailableFormats(CType(Val(cboFormat.SelectedValue), FileFormat))
			' Tuples compare by value, so Distinct merges repeats. With bitrates 128, 64 and 128
			' at the chosen frequency and channel count, the list becomes 64 "64 Kbps" then 128
			' "128 Kbps".
			displayFormats.AddRange((From f1 In formats _
				Where f1.Frequency = frequency AndAlso f1.Channels = CType(channels, AudioChannels) AndAlso f1.BitRate > 0
				Order By f1.BitRate
				Select New Tuple(Of Integer, String)(CType(f1.BitRate, Int32), CType(f1.BitRate, Int32) & " Kbps")).Distinct)
			ratesListed = True

		Else
			cboBitRate.Visible = False
			lblBitRate.Visible = False
			cboFrequency.Visible = False
			lblFrequency.Visible = False
			optStereo.Visible = False
			optMono.Visible = False
			lblSampleSizeCap.Visible = False
			lblSampleSize.Visible = False
		End If

		If ratesListed Then
			With cboBitRate
				.DisplayMember = "Item2"
				.ValueMember = "Item1"
				.DataSource = displayFormats
				.SelectedValue = savedRate
			End With

			' The bitrate combo and its label show only when rates exist. The other controls
			' reappear in case an earlier call hid them.
			cboBitRate.Visible = (displayFormats.Count > 0)
			lblBitRate.Visible = (displayFormats.Count > 0)
			cboFrequency.Visible = True
			lblFrequency.Visible = True
			optStereo.Visible = True
			optMono.Visible = True
			lblSampleSizeCap.Visible = True
			lblSampleSize.Visible = True
		End If

		' The Integer count is treated as a Boolean, so any nonzero count counts as True. If 128
		' is not listed either, nothing is selected, and cmdOK_Click then asks for a bitrate.
		If cboBitRate.Items.Count AndAlso cboBitRate.SelectedIndex < 0 Then
			' Select default rate of 128 when no saved rate was reselected
			cboBitRate.SelectedValue = 128
		End If

		ExitMethod2(DebugMode.Normal, "")
	End Sub

	Private Sub DisplayFrequencies()
		EnterMethod2(DebugMode.Normal, "")
		Dim frequencies As New List(Of Tuple(Of Integer, String))

		' The rates the format offers, for example 44100 as "44.1 KHz". With one entry, the combo is
		' disabled below.
		For Each hz As Integer In GetAvailableFormats(CType(Val(cboFormat.SelectedValue), FileFormat)).Select(Function(a) CInt(a.Frequency)).Distinct.OrderBy(Function(a) a)
			' For example, 48000 becomes "48 KHz", because "0.#" drops an empty fraction.
			frequencies.Add(New Tuple(Of Integer, String)(hz, (hz / 1000).ToString("0.#") & " KHz"))
		Next

		With cboFrequency
			.DisplayMember = "Item2"
			.ValueMember = "Item1"
			.DataSource = frequencies
		End With

		' Opus is offered at 48 KHz only, so its combo is disabled.
		cboFrequency.Enabled = (cboFrequency.Items.Count > 1)
		ExitMethod2(DebugMode.Normal, "")
	End Sub

	Private Sub cboFormat_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboFormat.SelectedIndexChanged
		EnterMethod2(DebugMode.Normal, "")
		' With no format or a format offered in stereo only, stereo is forced and locked. Checking
		' optStereo also fires its CheckedChanged handler.
		If cboFormat.SelectedValue <= 0 OrElse Not OffersMono(CType(Val(cboFormat.SelectedValue), FileFormat)) Then
			optStereo.Checked = True
			optMono.Enabled = False
			optStereo.Enabled = False

		Else
			optMono.Enabled = True
			optStereo.Enabled = True

		End If

		' Only frequencies and bitrates are rebuilt. Rebuilding the format list would reset the
		' selection that raised this event.
		OnFormatChanged(False, True, True)
		ExitMethod2(DebugMode.Normal, "")
	End Sub

	Public Sub New()
		' This call is required by the Windows Form Designer
		InitializeComponent()

		mDisabledFormats = New List(Of FileFormat)

	End Sub

	Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
		' A bitrate is required for every selected format that offers bitrates.
		If Val(cboFormat.SelectedValue) > 0 AndAlso cboBitRate.Items.Count > 0 Then
			If Val(cboBitRate.SelectedValue) <= 0 Then
				' A temporary TopMost form owns the message box so it shows above other windows.
				' Using disposes that form afterwards.
				Using frm As New Form With {.TopMost = True}
					MessageBox.Show(frm, "Please select a bitrate.", My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Warning)
				End Using
				' Leaving without setting DialogResult keeps the dialog open.
				Exit Sub
			End If
		End If

		' Setting DialogResult closes a form shown modally.
		Me.DialogResult = Windows.Forms.DialogResult.OK
	End Sub

	Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
		Me.DialogResult = Windows.Forms.DialogResult.Cancel
	End Sub

	Private Sub cboFrequency_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboFrequency.SelectedIndexChanged
		OnFormatChanged(False, False, True)
	End Sub

	Private Sub frmAudioFormat_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
		' Escape gives the same result as the Cancel button.
		If e.KeyCode = Keys.Escape Then Me.DialogResult = Windows.Forms.DialogResult.Cancel
	End Sub

	Private Sub optStereo_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optStereo.CheckedChanged
		' The rate list is filtered by channel count, so a change in channels rebuilds only the
		' bitrates.
		OnFormatChanged(False, False, True)
	End Sub

	Private Sub optMono_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optMono.CheckedChanged
		OnFormatChanged(False, False, True)
	End Sub

	Private Shared Function OffersMono(format As FileFormat) As Boolean
		' True when at least one available combination of the format is mono.
		Return GetAvailableFormats(format).Any(Function(a) a.Channels = AudioChannels.Mono)
	End Function

	Private Sub frmAudioFormat_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
		' Goes through the setter, so the lists are rebuilt and the stored format is selected once
		' the form is on screen.
		Format = mFormat
	End Sub
End Class
