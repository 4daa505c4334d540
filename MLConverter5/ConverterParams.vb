''' <summary>
''' Groups settings as auto-implemented properties with no logic of its own, so callers set and read
''' every value; unassigned strings stay Nothing and unassigned numbers stay zero.
''' </summary>
Public Class ConverterParams

    Public Property SourceDir As String
    Public Property DestDir As String
    Public Property SourceFile As String
    Public Property TempFile As String
    Public Property RenamedOriginalFile As String
    Public Property DestinationFile As String
    Public Property OutFormat As Integer
    Public Property InChannels As Integer
    Public Property InFrequency As Integer
    Public Property InFormat As Integer
    Public Property Frequency As Integer
    Public Property BitRate As Integer
    Public Property Channels As Integer
    Public Property Kbps As Integer
    ''' <summary>
    ''' Both delete flags start as True, so a caller must set them to False explicitly.
    ''' </summary>
    Public Property DeleteSource As Boolean = True
    Public Property DeleteJob As Boolean = True
    Public Property JobFile As String
    Public Property OutputFilenameIsSame As Boolean
    Public Property PipelineDelay As UInteger
    Public Property PipelineTimeout As UInteger
    ''' <summary>
    ''' Starts as an empty string rather than Nothing, unlike the other string properties.
    ''' </summary>
    Public Property LogName As String = ""

End Class
