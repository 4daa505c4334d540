' Stand-in for the Extended WPF Toolkit (Xceed.Wpf.Toolkit; not served here). Only the controls that
' the XAML of 002 and 006 uses, plus DoubleUpDown, which 006 imports: text boxes that show and
' parse their Value. Value is a dependency property, because the XAML binds it.
Imports System.Globalization
Imports System.Windows.Markup

' The XAML compiler finds the toolkit's URI namespace only through this attribute in a referenced assembly.
<Assembly: XmlnsDefinition("http://schemas.xceed.com/wpf/xaml/toolkit", "Xceed.Wpf.Toolkit")>

Public Enum AutoSelectBehavior
    Never
    OnFocus
End Enum

Public Enum DateTimeFormat
    FullDateTime
    Custom
End Enum

''' <summary>
''' A TextBox that selects all its text when it gets the keyboard focus, if AutoSelectBehavior is OnFocus.
''' </summary>
Public Class AutoSelectTextBox
    Inherits TextBox

    Public Shared ReadOnly AutoSelectBehaviorProperty As DependencyProperty =
        DependencyProperty.Register("AutoSelectBehavior", GetType(AutoSelectBehavior), GetType(AutoSelectTextBox),
                                    New PropertyMetadata(AutoSelectBehavior.Never))

    Public Property AutoSelectBehavior As AutoSelectBehavior
        Get
            Return CType(GetValue(AutoSelectBehaviorProperty), AutoSelectBehavior)
        End Get
        Set(value As AutoSelectBehavior)
            SetValue(AutoSelectBehaviorProperty, value)
        End Set
    End Property

    Protected Overrides Sub OnGotKeyboardFocus(e As KeyboardFocusChangedEventArgs)
        MyBase.OnGotKeyboardFocus(e)
        If AutoSelectBehavior = AutoSelectBehavior.OnFocus Then SelectAll()
    End Sub

End Class

Namespace Primitives

    ''' <summary>
    ''' A TextBox showing a nullable Value. The text typed is parsed back into Value when the box
    ''' loses the focus; text that doesn't parse is replaced by the current Value.
    ''' </summary>
    Public MustInherit Class UpDownBase(Of T As Structure)
        Inherits TextBox

        Public Shared ReadOnly ValueProperty As DependencyProperty =
            DependencyProperty.Register("Value", GetType(T?), GetType(UpDownBase(Of T)),
                                        New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
                                                                      AddressOf OnValueChanged, AddressOf OnCoerceValue))

        Public Property Value As T?
            Get
                Return CType(GetValue(ValueProperty), T?)
            End Get
            Set(value As T?)
                SetValue(ValueProperty, value)
            End Set
        End Property

        Private Shared Sub OnValueChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            DirectCast(d, UpDownBase(Of T)).ShowValue()
        End Sub

        Private Shared Function OnCoerceValue(d As DependencyObject, value As Object) As Object
            If value Is Nothing Then Return Nothing
            Return DirectCast(d, UpDownBase(Of T)).Coerce(CType(value, T))
        End Function

        Protected Overridable Function Coerce(value As T) As T
            Return value
        End Function

        Protected MustOverride Function FormatValue(value As T) As String

        Protected MustOverride Function TryParseValue(text As String, ByRef value As T) As Boolean

        Protected Sub ShowValue()
            Text = If(Value.HasValue, FormatValue(Value.Value), "")
        End Sub

        Protected Overrides Sub OnLostKeyboardFocus(e As KeyboardFocusChangedEventArgs)
            MyBase.OnLostKeyboardFocus(e)
            Dim parsed As T
            If String.IsNullOrWhiteSpace(Text) Then
                Value = Nothing
            ElseIf TryParseValue(Text, parsed) Then
                Value = parsed
            End If
            ShowValue()
        End Sub

    End Class

End Namespace

''' <summary>
''' A date and time box. With Format Custom, FormatString gives the text's format. Minimum and
''' Maximum, when set, limit Value.
''' </summary>
Public Class DateTimeUpDown
    Inherits Primitives.UpDownBase(Of Date)

    Public Shared ReadOnly FormatProperty As DependencyProperty =
        DependencyProperty.Register("Format", GetType(DateTimeFormat), GetType(DateTimeUpDown),
                                    New PropertyMetadata(DateTimeFormat.FullDateTime, AddressOf OnFormatChanged))

    Public Shared ReadOnly FormatStringProperty As DependencyProperty =
        DependencyProperty.Register("FormatString", GetType(String), GetType(DateTimeUpDown),
                                    New PropertyMetadata(Nothing, AddressOf OnFormatChanged))

    Public Property Format As DateTimeFormat
        Get
            Return CType(GetValue(FormatProperty), DateTimeFormat)
        End Get
        Set(value As DateTimeFormat)
            SetValue(FormatProperty, value)
        End Set
    End Property

    Public Property FormatString As String
        Get
            Return CStr(GetValue(FormatStringProperty))
        End Get
        Set(value As String)
            SetValue(FormatStringProperty, value)
        End Set
    End Property

    Public Property Minimum As Date?
    Public Property Maximum As Date?

    Private Shared Sub OnFormatChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        DirectCast(d, DateTimeUpDown).ShowValue()
    End Sub

    Private ReadOnly Property Pattern As String
        Get
            Return If(Format = DateTimeFormat.Custom AndAlso Not String.IsNullOrEmpty(FormatString), FormatString, "F")
        End Get
    End Property

    Protected Overrides Function Coerce(value As Date) As Date
        If Minimum.HasValue AndAlso value < Minimum.Value Then Return Minimum.Value
        If Maximum.HasValue AndAlso value > Maximum.Value Then Return Maximum.Value
        Return value
    End Function

    Protected Overrides Function FormatValue(value As Date) As String
        Return value.ToString(Pattern, CultureInfo.CurrentCulture)
    End Function

    ''' <summary>
    ''' A text in the display format keeps the date part of the current Value (a time-only format
    ''' changes only the time); any other date text is parsed as a whole.
    ''' </summary>
    Protected Overrides Function TryParseValue(text As String, ByRef value As Date) As Boolean
        Dim parsed As Date
        If Date.TryParseExact(text, Pattern, CultureInfo.CurrentCulture, DateTimeStyles.NoCurrentDateDefault, parsed) Then
            value = If(parsed.Date = Date.MinValue AndAlso Me.Value.HasValue, Me.Value.Value.Date + parsed.TimeOfDay, parsed)
            Return True
        End If
        Return Date.TryParse(text, CultureInfo.CurrentCulture, DateTimeStyles.None, value)
    End Function

End Class

''' <summary>
''' A DateTimeUpDown for picking the publish date.
''' </summary>
Public Class DateTimePicker
    Inherits DateTimeUpDown
End Class

''' <summary>
''' A time span box (text as d.hh:mm:ss).
''' </summary>
Public Class TimeSpanUpDown
    Inherits Primitives.UpDownBase(Of TimeSpan)

    Protected Overrides Function FormatValue(value As TimeSpan) As String
        Return value.ToString()
    End Function

    Protected Overrides Function TryParseValue(text As String, ByRef value As TimeSpan) As Boolean
        Return TimeSpan.TryParse(text, CultureInfo.CurrentCulture, value)
    End Function

End Class

''' <summary>
''' A number box.
''' </summary>
Public Class DoubleUpDown
    Inherits Primitives.UpDownBase(Of Double)

    Protected Overrides Function FormatValue(value As Double) As String
        Return value.ToString(CultureInfo.CurrentCulture)
    End Function

    Protected Overrides Function TryParseValue(text As String, ByRef value As Double) As Boolean
        Return Double.TryParse(text, NumberStyles.Float, CultureInfo.CurrentCulture, value)
    End Function

End Class
