Imports GaldeLio.MLCore5
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions

Namespace Global.GaldeLio.Common5

    ''' <summary>
    ''' General helpers shared by every part of the suite.
    ''' </summary>
    Public Module ModGeneral

        ''' <summary>
        ''' Clamps value into [min, max]. Works for any comparable type (numbers, TimeSpan, enums).
        ''' </summary>
        Public Function ToRange(Of T As IComparable)(value As T, min As T, max As T) As T
            If value.CompareTo(min) < 0 Then Return min
            If value.CompareTo(max) > 0 Then Return max
            Return value
        End Function

        ''' <summary>
        ''' Invariant text for a date, in a form that SQL Server's CONVERT(datetime2, ...) parses.
        ''' </summary>
        <Extension>
        Public Function ToFixedFormat(value As Date, format As DateFormatEnum) As String
            Dim pattern As String
            Select Case format
                Case DateFormatEnum.dfYYYYMMDD : pattern = "yyyy-MM-dd"
                Case DateFormatEnum.dfYYYYMMDDHHMMSS : pattern = "yyyy-MM-dd HH:mm:ss"
                Case DateFormatEnum.dfHHMMSS : pattern = "HH:mm:ss"
                Case Else : pattern = "yyyy-MM-dd HH:mm:ss.fff"
            End Select
            Return value.ToString(pattern, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' As above; an empty value gives "".
        ''' </summary>
        <Extension>
        Public Function ToFixedFormat(value As Date?, format As DateFormatEnum) As String
            If Not value.HasValue Then Return ""
            Return ToFixedFormat(value.Value, format)
        End Function

        ''' <summary>
        ''' Rounds a time span up to the next whole second.
        ''' </summary>
        Public Function RoundUpToSecond(value As TimeSpan) As TimeSpan
            Dim ticks As Long = value.Ticks
            Dim remainder As Long = ticks Mod TimeSpan.TicksPerSecond
            If remainder > 0 Then ticks += TimeSpan.TicksPerSecond - remainder
            If remainder < 0 Then ticks -= remainder
            Return TimeSpan.FromTicks(ticks)
        End Function

        ''' <summary>
        ''' True when the file exists; False for Nothing, "" or any error.
        ''' </summary>
        Public Function CheckFileExists(path As String) As Boolean
            If String.IsNullOrWhiteSpace(path) Then Return False
            Try
                Return File.Exists(path)
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Opens the connection, giving up after timeoutMs. On failure errorText gets the reason.
        ''' </summary>
        Public Function QuickOpen(connection As SqlConnection, timeoutMs As Integer, ByRef errorText As String) As Boolean
            errorText = ""
            Try
                Dim openTask As Task = connection.OpenAsync()
                If Not openTask.Wait(timeoutMs) Then
                    errorText = "Timed out connecting to the database"
                    Return False
                End If
                Return connection.State = ConnectionState.Open
            Catch ex As Exception
                Dim inner As Exception = If(TypeOf ex Is AggregateException AndAlso ex.InnerException IsNot Nothing, ex.InnerException, ex)
                errorText = inner.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Returns field fieldNo (1-based) of line, split by delimiter. pos gets the 1-based position
        ''' of the delimiter after that field, or 0 when there is none.
        ''' </summary>
        Public Function ParseLine(line As String, fieldNo As Integer, delimiter As String, ByRef pos As Integer, trimResult As Boolean, ignoreCase As Boolean) As String
            pos = 0
            If line Is Nothing OrElse fieldNo < 1 Then Return ""
            Dim comparison = If(ignoreCase, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)
            Dim start As Integer = 0
            For i As Integer = 1 To fieldNo - 1
                Dim found = line.IndexOf(delimiter, start, comparison)
                If found < 0 Then Return ""
                start = found + delimiter.Length
            Next
            Dim fieldEnd = line.IndexOf(delimiter, start, comparison)
            Dim field As String
            If fieldEnd < 0 Then
                field = line.Substring(start)
            Else
                field = line.Substring(start, fieldEnd - start)
                pos = fieldEnd + 1
            End If
            Return If(trimResult, field.Trim, field)
        End Function

        ''' <summary>
        ''' Duration of a buffer of 16-bit PCM.
        ''' </summary>
        Public Function GetAudioBufferDuration(byteCount As Long, sampleRate As Integer, channels As Integer) As TimeSpan
            If sampleRate <= 0 OrElse channels <= 0 Then Return TimeSpan.Zero
            Return TimeSpan.FromSeconds(byteCount / (sampleRate * channels * 2.0))
        End Function

        ''' <summary>
        ''' A new, unused path in the temporary folder with the given extension.
        ''' </summary>
        Public Function GetTempFilename(extension As String) As String
            extension = If(extension, "").TrimStart("."c)
            Return Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString("N") & If(extension > "", "." & extension, ""))
        End Function

        ''' <summary>
        ''' Length of the file in bytes, or 0 when it can't be read.
        ''' </summary>
        Public Function GetFileLength(path As String) As Long
            Try
                Return New FileInfo(path).Length
            Catch ex As Exception
                Return 0
            End Try
        End Function

        ''' <summary>
        ''' Deletes the file if it exists.
        ''' </summary>
        Public Sub DFSDelete(path As String)
            If CheckFileExists(path) Then File.Delete(path)
        End Sub

        ''' <summary>
        ''' The title of the running program (AssemblyTitle, else its name).
        ''' </summary>
        Public Function GetApplicationTitle() As String
            Dim entry As Assembly = Assembly.GetEntryAssembly
            If entry Is Nothing Then Return "GaldeLio"
            Dim title = entry.GetCustomAttribute(Of AssemblyTitleAttribute)
            If title IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(title.Title) Then Return title.Title
            Return entry.GetName.Name
        End Function

        ''' <summary>
        ''' True when the character belongs to the given class.
        ''' </summary>
        Public Function CheckString(character As Char, type As CheckStringTypeEnum) As Boolean
            Select Case type
                Case CheckStringTypeEnum.Numbers : Return Char.IsDigit(character)
                Case CheckStringTypeEnum.AlphaNumeric : Return Char.IsLetterOrDigit(character)
                Case CheckStringTypeEnum.UCaseAlphabet : Return Char.IsUpper(character)
                Case CheckStringTypeEnum.AlphabetAndSpace : Return Char.IsLetter(character) OrElse character = " "c
                Case CheckStringTypeEnum.NumbersAndSpace : Return Char.IsDigit(character) OrElse character = " "c
            End Select
            Return False
        End Function

    End Module

End Namespace
