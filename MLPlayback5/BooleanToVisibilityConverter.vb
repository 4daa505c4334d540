' Converts a Boolean binding value to Visible or Collapsed for WPF, with an option to invert it
' first. Convert and ConvertBack only pass through to the Generic methods, and the reverse
' direction produces no value.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows

Public Class BooleanToVisibilityConverter
    Implements IValueConverter


    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return GenericConvert(value, targetType, parameter)
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return GenericConvertBack(value, targetType, parameter)
    End Function

    Public Function GenericConvert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object) As Object
        ' The parameter is compared late-bound, so a converter parameter equal to 1 (for example
        ' the text "1" from XAML) flips the value before it is tested; any other parameter leaves
        ' it as is.
        If parameter = 1 Then
            value = Not value
        End If
        If CType(value, Boolean) Then
            Return Visibility.Visible
        End If
        Return Visibility.Collapsed
    End Function

    Public Function GenericConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object) As Object
        ' Returning Nothing means a Visibility change is never turned back into a Boolean for the
        ' source.
        Return Nothing
    End Function
End Class
