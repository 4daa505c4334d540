''' <summary>
''' WPF value converter that turns a playing flag into a button caption. True gives "Pause"; False
''' or any non-Boolean value gives "Play".
''' </summary>
Public Class IsPlayingToCaptionConverter
    Implements System.Windows.Data.IValueConverter

    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        If TypeOf value Is Boolean Then
            If CBool(value) Then Return "Pause" Else Return "Play"
        Else
            Return "Play"
        End If
    End Function

    ''' <summary>
    ''' One-way only: converting back always yields Nothing.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
