Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

''' <summary>
''' Negates in both directions, so ConvertBack undoes Convert. For example, 5 shows as -5 and -5
''' writes back 5. CInt rounds halves to even, so 2.5 shows as -2. Input CInt rejects, and
''' Integer.MinValue (whose negation overflows), give 0.
''' </summary>
Public Class NegateIntegerConverter
	Implements IValueConverter

	Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
		Try
			Return -CInt(value)
		Catch ex As Exception
			Return 0
		End Try
	End Function

	Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
		Try
			Return -CInt(value)
		Catch ex As Exception
			Return 0
		End Try
	End Function
End Class

''' <summary>
''' Base class for converters which process a value and result in a Visibility value
'''   If only the <cref>Visibility</cref> is set and the <cref>InVisibility</cref>
'''   is left to Collapsed, setting <cref>SetVisibilityWhenTrue</cref> to true
'''   will make the Trues be Visible and the Falses be Collapsed, setting it to
'''   false reverses this.
''' </summary>
Public MustInherit Class VisibiltyConverterBase

	Protected _Visibility As Visibility = Visibility.Visible
	Protected _InVisibility As Visibility = Visibility.Collapsed
	Protected _SetVisibilityWhenTrue As Boolean = True

	''' <summary>
	''' Gets or sets the value which will be returned
	'''   when the processed value is set, true or matching expectations
	'''   or otherwise reversed to Visibility.Collapsed if 
	'''   SetVisibilityWhenTrue is set to true
	''' </summary>
	Public Property Visibility() As Visibility
		Get
			Return _Visibility
		End Get
		Set(ByVal Value As Visibility)
			_Visibility = Value
		End Set
	End Property

	''' <summary>
	''' Gets or sets the value which will be returned
	'''   when the processed value is not set, false or not matching expectations
	'''   or otherwise reversed to Visibility.Visible if 
	'''   SetVisibilityWhenTrue is set to true
	''' </summary>
	Public Property InVisibility() As Visibility
		Get
			Return _InVisibility
		End Get
		Set(ByVal Value As Visibility)
			_InVisibility = Value
		End Set
	End Property

	''' <summary>
	''' Gets or sets whether Visibility should be returned if
	'''   the input is true or matches expectations
	''' </summary>
	Public Property SetVisibilityWhenTrue() As Boolean
		Get
			Return _SetVisibilityWhenTrue
		End Get
		Set(ByVal Value As Boolean)
			_SetVisibilityWhenTrue = Value
		End Set
	End Property

End Class

Public Class TypeToVisibilityConverter
	Inherits VisibiltyConverterBase
	Implements IValueConverter

	''' <summary>
	''' Converts the passed type and returns a visibility of Visibilty or InVisibilityto indicate whether the type matches.
	''' </summary>
	Public Overridable Function _
	  Convert(ByVal Value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object _
	  Implements IValueConverter.Convert

		' The parameter must be a Type object, such as one from x:Type. A missing type or a
		' null value gives UnsetValue, so the binding falls back.
		Dim compareType As Type = TryCast(parameter, Type)
		If compareType Is Nothing OrElse Value Is Nothing Then
			Return DependencyProperty.UnsetValue
		Else
			' IsAssignableFrom also matches subclasses and implemented interfaces. Comparing
			' the result with _SetVisibilityWhenTrue means that, when it is False, a non-match
			' gives _Visibility.
			If compareType.IsAssignableFrom(Value.[GetType]()) = _SetVisibilityWhenTrue Then
				Return _Visibility
			End If
		End If

		Return _InVisibility

	End Function

	Public Overridable Function ConvertBack(ByVal Value As Object, ByVal TargetType As Type, ByVal Parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
		Return Binding.DoNothing
	End Function
End Class

Public Class EnumToVisibilityConverter
	Inherits TypeToVisibilityConverter

	''' <summary>
	''' Both value and parameter must be defined members of an enum. The parameter must be an
	''' enum value itself, not its name as a string, because parameter.GetType is passed to
	''' IsDefined.
	''' </summary>
	Public Overrides Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object

		If value Is Nothing OrElse Not [Enum].IsDefined(value.GetType, value) Then
			Return DependencyProperty.UnsetValue
		End If

		If Not [Enum].IsDefined(parameter.GetType, parameter) Then
			Return DependencyProperty.UnsetValue
		End If

		Dim val = [Enum].Parse(value.GetType, value.ToString())
		If val Is Nothing Then
			Return DependencyProperty.UnsetValue
		End If

		Dim parm = [Enum].Parse(parameter.GetType, parameter.ToString())
		If parm Is Nothing Then
			Return DependencyProperty.UnsetValue
		End If

		' This reads as (val = parm) = _SetVisibilityWhenTrue. The late-bound comparison of
		' the two parsed values decides the match.
		If val = parm = _SetVisibilityWhenTrue Then
			Return _Visibility
		End If

		Return _InVisibility

	End Function

	Public Overrides Function ConvertBack(ByVal Value As Object, ByVal TargetType As Type, ByVal Parameter As Object, ByVal culture As CultureInfo) As Object
		Return Binding.DoNothing
	End Function
End Class

Public Class NumberHasValueConverter
	Implements IValueConverter

	Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
		' IsNumeric also accepts numeric strings, so "0.0" gives False and "3" gives True.
		' Anything non-numeric gives UnsetValue.
		If IsNumeric(value) Then
			If CDbl(value) = 0 Then
				Return False
			Else
				Return True
			End If
		End If

		Return DependencyProperty.UnsetValue

	End Function

	Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
		Throw New NotImplementedException()
	End Function
End Class

Public Class StringHasValueConverter
	Implements IValueConverter

	Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
		Dim s = TryCast(value, String)

		' Non-strings, including Nothing, count as having no value. A string of only spaces
		' also gives False.
		If s IsNot Nothing Then
			If String.IsNullOrWhiteSpace(s) Then
				Return False
			Else
				Return True
			End If
		Else
			Return False
		End If

	End Function

	Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
		Throw New NotImplementedException()
	End Function
End Class

Public Class StringIsNullOrWhiteSpaceConverter
	Implements IValueConverter

	Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
		Dim s = TryCast(value, String)

		' Non-strings count as blank, so a bound number or Nothing gives True.
		If s IsNot Nothing Then
			Return String.IsNullOrWhiteSpace(s)
		Else
			Return True
		End If
	End Function

	Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
		Throw New NotImplementedException()
	End Function
End Class

''' <summary>
''' Process to convert a boolean value to the bool of its inverse
''' NOTE: No data is passed to back to this bound source so this can be used in one direction only
''' E.G. Read-Only Radio Buttons intended to show the selected choice, not change it
''' </summary>
Public Class BoolRadioConverter
	Implements IValueConverter

	Public Property Inverse As Boolean = False
	Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
		Dim retval As Boolean = CBool(value)

		Return If(Inverse, Not (retval), retval)

	End Function

	''' <summary>
	''' With Inverse set, a checked button writes False back, which Convert turns into True
	''' again.
	''' </summary>
	Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
		' Ignore the back conversion because it is going to try and update the source as well as the destination, 
		' we just want the destination to show the correct stat regardless of what it is
		If CBool(value) Then Return Not (Inverse)

		' convert the destination to a null so it does not attempt to change the source (it seems to creates it and leave it with no value)
		Return Nothing
	End Function
End Class

Public Class StringHasValueToVisibilityConverter
	Inherits VisibiltyConverterBase
	Implements IValueConverter

	Public Overridable Function _
	  Convert(ByVal Value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal Culture As CultureInfo) As Object _
	  Implements IValueConverter.Convert

		Dim s = TryCast(Value, String)

		If s IsNot Nothing Then
			' Gives _Visibility for text when SetVisibilityWhenTrue is True, or for a blank
			' string when it is False. Non-strings give UnsetValue.
			If String.IsNullOrWhiteSpace(s) <> _SetVisibilityWhenTrue Then
				Return _Visibility
			End If
		Else
			Return DependencyProperty.UnsetValue
		End If

		Return _InVisibility

	End Function

	Public Overridable Function ConvertBack(ByVal Value As Object, ByVal targetType As Type, ByVal Parameter As Object, ByVal Culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
		Return Binding.DoNothing
	End Function
End Class

''' <summary>
''' Converter to convers a UTC datetime into its local time.
''' </summary>
Public Class UtcToLocalDateTimeConverter
	Implements IValueConverter

	Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
		If value Is Nothing Then
			Return Nothing
		Else
			Try
				' The value is round-tripped through ToString and parsed with the current
				' thread culture, not the culture argument. Kind is forced to Utc, so a parsed
				' 12:00 is always shifted to local time. Unparseable input gives UnsetValue.
				Return DateTime.SpecifyKind(DateTime.Parse(value.ToString), DateTimeKind.Utc).ToLocalTime
			Catch ex As Exception
				Return DependencyProperty.UnsetValue
			End Try
		End If
	End Function

	Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
		If value Is Nothing Then
			Return Nothing
		Else
			Try
				' This is the reverse of Convert: the parsed time is taken as local and
				' shifted to UTC.
				Return DateTime.SpecifyKind(DateTime.Parse(value.ToString), DateTimeKind.Local).ToUniversalTime
			Catch ex As Exception
				Return DependencyProperty.UnsetValue
			End Try
		End If
	End Function
End Class

<ValueConversion(GetType(Boolean), GetType(Double))>
Public Class BoolToDoubleConverter
	Implements IValueConverter

	Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
		Try
			' True returns the parameter as a Double and False returns 0. A value CBool cannot
			' read, or a parameter that is not a number, gives UnsetValue.
			Return If(CBool(value), System.Convert.ToDouble(parameter, CultureInfo.InvariantCulture), 0.0)
		Catch ex As Exception
			Return DependencyProperty.UnsetValue
		End Try
	End Function
	Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
		Return Nothing
	End Function
End Class

Class AutoGreyableImage
	Inherits System.Windows.Controls.Image

	Shared Sub New()
		' Overriding IsEnabled metadata makes every AutoGreyableImage react to enable changes.
		' The default stays True.
		UIElement.IsEnabledProperty.OverrideMetadata(GetType(AutoGreyableImage),
													 New FrameworkPropertyMetadata(True,
													 New PropertyChangedCallback(AddressOf OnAutoGreyScaleImageIsEnabledPropertyChanged)))
	End Sub

	'Changing all the images this way, for whatever reason an valueconverter wasn't suitable
	Private Shared Sub OnAutoGreyScaleImageIsEnabledPropertyChanged(
						source As DependencyObject,
						args As System.Windows.DependencyPropertyChangedEventArgs)
		Dim image As AutoGreyableImage = TryCast(source, AutoGreyableImage)
		Dim isEnabled As Boolean = Convert.ToBoolean(args.NewValue)

		If image IsNot Nothing AndAlso image.Source IsNot Nothing Then

			If isEnabled = False Then

				' get the bitmap
				Dim bitmapImage As BitmapSource = CType(image.Source, BitmapSource)

				' greyscale
				image.Source = New FormatConvertedBitmap(bitmapImage, PixelFormats.Gray32Float, Nothing, 0.0)

				' mask original picture
				image.OpacityMask = New ImageBrush(bitmapImage)

			Else
				' Only the greyscale wrapper is unwrapped. It is restored to the object that
				' was first assigned.
				If TypeOf image.Source Is FormatConvertedBitmap Then
					'back to the original source
					image.Source = CType(image.Source, FormatConvertedBitmap).Source
				End If

				image.OpacityMask = Nothing
			End If
		End If
	End Sub

End Class
