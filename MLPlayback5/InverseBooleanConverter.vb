' Negates a Boolean value for WPF bindings, for example to enable a control while a flag is False.
' The interface methods forward to the Generic methods, and the reverse direction deliberately
' returns no value.
Imports System.Windows.Data
Imports System.Globalization
Imports System.Windows

Public Class InverseBooleanConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return GenericConvert(value, targetType, parameter)
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return GenericConvertBack(value, targetType, parameter)
    End Function

    Public Function GenericConvert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object) As Object
        ' Not is applied late-bound to the boxed value, so a Boolean True comes back as False and
        ' the reverse.
        Return Not value
    End Function

    Public Function GenericConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object) As Object
        ' UnsetValue tells the binding that no value was produced, so the bound source is not
        ' written back.
        Return DependencyProperty.UnsetValue
    End Function
End Class
