Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media.Imaging

''' <summary>
''' Maps a Boolean playing state to a play or pause button image, so bindings can show the action
''' the user can take next.
''' </summary>
Public NotInheritable Class IsPlayingToImageConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Pack URI base for images built into the MLPlayback5 assembly; each branch below adds
        ' only the file name.
        Dim pic As String = "pack://application:,,,/MLPlayback5;component/Resources/Images/"

        If TypeOf value Is Boolean Then
            If CBool(value) = True Then

                ' Val reads the leading number of the ConverterParameter, so "16" picks the small
                ' image and any other parameter the full-size one.
                If Val(parameter) = 16 Then
                    ' True means playback is running, so the button shows pause.
                    pic &= "Pause-Ribbon16.png"
                Else
                    pic &= "Pause-Ribbon.png"
                End If
            Else
                If Val(parameter) = 16 Then
                    pic &= "PlayRibbon16.png"
                Else
                    pic &= "Play-Ribbon.png"
                End If
            End If
        Else
            ' Any non-Boolean value, including Nothing, gets the play image, the same as False.
            If Val(parameter) = 16 Then
                pic &= "PlayRibbon16.png"
            Else
                pic &= "Play-Ribbon.png"
            End If
        End If

        ' Each call loads a new BitmapImage, even for a repeated state and parameter.
        Dim img As BitmapImage = New BitmapImage
        ' UriSource must be set between BeginInit and EndInit.
        img.BeginInit()
        img.UriSource = New Uri(pic)
        img.EndInit()
        Return img
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' No conversion back to a playing state exists; every input returns Nothing.
        Return Nothing
    End Function


End Class
