Imports GaldeLio.MLCore5

Namespace Global.GaldeLio.Common5

    ''' <summary>
    ''' What a GoodInputbox accepts.
    ''' </summary>
    Public Class GoodInputBoxParams
        Public Enum ValidCharsEnum
            aAllCharacters
            aNumbers
            aAlphaNumeric
        End Enum

        ''' <summary>
        ''' The longest answer allowed; 0 means no limit.
        ''' </summary>
        Public Property MaxAnswerLength As Integer
        ''' <summary>
        ''' With the default, the KeyPress filter lets every character through.
        ''' </summary>
        Public Property ValidChars As ValidCharsEnum = ValidCharsEnum.aAllCharacters
    End Class

    ''' <summary>
    ''' A modal text prompt with OK and Cancel.
    ''' </summary>
    Public Class GoodInputbox
        Inherits Form

        Private ReadOnly lblPrompt As New Label With {.AutoSize = False, .Location = New Point(12, 12), .Size = New Size(360, 48)}
        Private ReadOnly txtAnswer As New TextBox With {.Location = New Point(12, 66), .Size = New Size(360, 20)}
        Private ReadOnly btnOK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(216, 98)}
        Private ReadOnly btnCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Location = New Point(297, 98)}
        ''' <summary>
        ''' A default object lets KeyPress read ValidChars even when Parameters is never set.
        ''' </summary>
        Private _Parameters As New GoodInputBoxParams

        Public Sub New()
            FormBorderStyle = FormBorderStyle.FixedDialog
            MaximizeBox = False
            MinimizeBox = False
            ShowInTaskbar = False
            StartPosition = FormStartPosition.CenterParent
            ClientSize = New Size(384, 132)
            Text = GetApplicationTitle()
            Controls.AddRange({lblPrompt, txtAnswer, btnOK, btnCancel})
            ' Enter and Escape press OK and Cancel, whose DialogResult closes the modal form with
            ' that result.
            AcceptButton = btnOK
            CancelButton = btnCancel
            AddHandler txtAnswer.KeyPress, AddressOf txtAnswer_KeyPress
        End Sub

        Public Property PromptText As String
            Get
                Return lblPrompt.Text
            End Get
            Set(value As String)
                lblPrompt.Text = value
            End Set
        End Property

        Public Property AnswerText As String
            Get
                Return txtAnswer.Text
            End Get
            Set(value As String)
                txtAnswer.Text = value
            End Set
        End Property

        Public Property Parameters As GoodInputBoxParams
            Get
                Return _Parameters
            End Get
            Set(value As GoodInputBoxParams)
                ' Nothing is replaced by fresh defaults. A MaxAnswerLength of 0 or less gives
                ' 32767 rather than 0, and only typing is limited by it.
                _Parameters = If(value, New GoodInputBoxParams)
                txtAnswer.MaxLength = If(_Parameters.MaxAnswerLength > 0, _Parameters.MaxAnswerLength, 32767)
            End Set
        End Property

        Private Sub txtAnswer_KeyPress(sender As Object, e As KeyPressEventArgs)
            ' Backspace and other control characters always pass, so the answer can still be
            ' edited under any filter.
            If Char.IsControl(e.KeyChar) Then Return
            Select Case _Parameters.ValidChars
                Case GoodInputBoxParams.ValidCharsEnum.aNumbers
                    ' Handled = True drops the keystroke. Only typed characters are checked, so
                    ' text set through AnswerText is neither filtered nor shortened.
                    e.Handled = Not CheckString(e.KeyChar, CheckStringTypeEnum.Numbers)
                Case GoodInputBoxParams.ValidCharsEnum.aAlphaNumeric
                    e.Handled = Not CheckString(e.KeyChar, CheckStringTypeEnum.AlphaNumeric)
            End Select
        End Sub

        ''' <summary>
        ''' Shows the prompt; True when the user pressed OK.
        ''' </summary>
        Public Shadows Function ShowDialog() As Boolean
            ' A click on OK maps to True; closing by Cancel, Escape or the window's close box maps
            ' to False.
            Return MyBase.ShowDialog() = DialogResult.OK
        End Function

        ''' <summary>
        ''' Asks for a text. On OK, answer gets the text and the result is True.
        ''' </summary>
        Public Shared Shadows Function Show(prompt As String, ByRef answer As String, defaultText As String, title As String, params As GoodInputBoxParams) As Boolean
            Using box As New GoodInputbox
                ' Parameters are set before the default text, so MaxLength is already in place.
                box.Parameters = params
                box.PromptText = prompt
                box.AnswerText = defaultText
                ' A blank title keeps the application title set by the constructor.
                If Not String.IsNullOrWhiteSpace(title) Then box.Text = title
                If box.ShowDialog() Then
                    ' On Cancel, answer is left as it was and False is returned; the Using block
                    ' disposes the form either way.
                    answer = box.AnswerText
                    Return True
                End If
                Return False
            End Using
        End Function
    End Class

End Namespace
