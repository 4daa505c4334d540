''' <summary>
''' A TextBox that selects all its text whenever it gets focus and can restrict input by mode.
''' Setting TextMode stores the mode and maps it onto the base CharacterCasing. The key handlers
''' read the stored mode: in Numbers mode, KeyDown drops Shift+Insert and KeyPress passes each typed
''' character through LimitKeys, which cancels any that CheckString rejects.
''' </summary>
Public Class USelectTextBox
    Inherits Global.System.Windows.Forms.TextBox


    Public Sub New()

    End Sub

    Public Enum TextModeEnum
        Normal = 0
        UpperCase = 1
        LowerCase = 2
        Numbers = 3

    End Enum

    ''' <summary>
    ''' Backing field read by the key handlers; a value outside the four enum members leaves both it
    ''' and CharacterCasing unchanged, since the Select Case has no Case Else.
    ''' </summary>
    Private mTextMode As TextModeEnum = TextModeEnum.Normal
    Public Property TextMode As TextModeEnum
        Get
            Return mTextMode
        End Get
        Set(value As TextModeEnum)
            Select Case value
                Case TextModeEnum.LowerCase
                    CharacterCasing = Windows.Forms.CharacterCasing.Lower
                    mTextMode = TextModeEnum.LowerCase
                Case TextModeEnum.Normal
                    CharacterCasing = Windows.Forms.CharacterCasing.Normal
                    mTextMode = TextModeEnum.Normal
                Case TextModeEnum.Numbers
                    CharacterCasing = Windows.Forms.CharacterCasing.Normal
                    mTextMode = TextModeEnum.Numbers
                Case TextModeEnum.UpperCase
                    CharacterCasing = Windows.Forms.CharacterCasing.Upper
                    mTextMode = TextModeEnum.UpperCase
            End Select
        End Set
    End Property
    Private Sub USelectTextBox_GotFocus(sender As Object, e As System.EventArgs) Handles Me.GotFocus
        ' Selection is queued with BeginInvoke so it runs after the current focus and mouse
        ' handling finishes; selecting directly here could be undone by the click that gave focus.
        BeginInvoke(New Action(Sub()

                                   SelectAll()

                                           End Sub))
    End Sub


    Private Sub USelectTextBox_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Select Case mTextMode
            Case TextModeEnum.Numbers
                ' Shift+Insert pastes, which would bypass the per-character KeyPress filter.
                If e.KeyCode = Keys.Insert AndAlso My.Computer.Keyboard.ShiftKeyDown Then e.SuppressKeyPress = True

        End Select
    End Sub

    Private Sub USelectTextBox_KeyPress(sender As Object, e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress

        Select Case mTextMode
            Case TextModeEnum.Numbers
                LimitKeys(e, CheckStringTypeEnum.Numbers)

        End Select
    End Sub


    Public Sub LimitKeys(ByRef e As System.Windows.Forms.KeyPressEventArgs, LimitTo As CheckStringTypeEnum)
        Select Case Asc(e.KeyChar)
            ' Backspace, Tab, Enter, Escape and the period (ASCII 46) always pass through
            ' unchecked.
            Case 8, 9, 13, 27, 46
            Case Else

                If CheckString(e.KeyChar, LimitTo) Then

                Else
                    e.KeyChar = ChrW(0)
                    e.Handled = True

                End If
        End Select

    End Sub

End Class
