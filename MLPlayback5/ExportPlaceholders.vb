''' <summary>
''' Builds a filename-style string from a template by replacing % tokens with parts of a start time,
''' an end time and a log name. GetPlaceholders supplies each token with a caption for display, and
''' Format performs the substitution. Within each group, Format replaces the longer tokens before
''' the shorter ones that share their prefix. It replaces the log name last, and the finished text
''' is passed through SanitizeFilename before it is returned.
''' </summary>
Public Class ExportPlaceholders
    Public Class ExportPlaceholderItem
        Public Placeholder As String
        Public Description As String
        ''' <summary>
        ''' Pairs a token with the caption shown for it; neither value is checked.
        ''' </summary>
        Public Sub New(ByRef sPlaceholder As String, ByRef sDescription As String)
            Placeholder = sPlaceholder
            Description = sDescription
        End Sub
    End Class
    ''' <summary>
    ''' Returns a new list on every call, so callers may reorder or edit it. The order is the log
    ''' name, then the start-time tokens, then the matching end-time tokens.
    ''' </summary>
    Public Shared Function GetPlaceholders() As List(Of ExportPlaceholderItem)
        Dim result As New List(Of ExportPlaceholderItem)

        With result
            .Add(New ExportPlaceholderItem("%LN", "Log Name"))
            .Add(New ExportPlaceholderItem("%SYYYY", "Start Time Year"))
            .Add(New ExportPlaceholderItem("%SMMM", "Start Time Month Text (3 chars)"))
            .Add(New ExportPlaceholderItem("%SDDD", "Start Time Day Text (3 chars)"))
            .Add(New ExportPlaceholderItem("%SMM", "Start Time Month Number"))
            .Add(New ExportPlaceholderItem("%SDD", "Start Time Day Number"))
            .Add(New ExportPlaceholderItem("%SHH", "Start Time Hour"))
            .Add(New ExportPlaceholderItem("%Smm", "Start Time Minute"))
            .Add(New ExportPlaceholderItem("%Sss", "Start Time Second"))

            .Add(New ExportPlaceholderItem("%EYYYY", "End Time Year"))
            .Add(New ExportPlaceholderItem("%EMMM", "End Time Month Text (3 chars)"))
            .Add(New ExportPlaceholderItem("%EDDD", "End Time Day Text (3 chars)"))
            .Add(New ExportPlaceholderItem("%EMM", "End Time Month Number"))
            .Add(New ExportPlaceholderItem("%EDD", "End Time Day Number"))
            .Add(New ExportPlaceholderItem("%EHH", "End Time Hour"))
            .Add(New ExportPlaceholderItem("%Emm", "End Time Minute"))
            .Add(New ExportPlaceholderItem("%Ess", "End Time Second"))
        End With

        Return result
    End Function
    ''' <summary>
    ''' SourceText is passed ByVal, so the caller's template is untouched. For example, the template
    ''' "%SHH%Smm" with a start time of 9:05 gives "0905".
    ''' </summary>
    Public Shared Function Format(SourceText As String, ByRef dtStartTime As DateTime, ByRef dtEndTime As DateTime, ByRef LogName As String) As String
        SourceText = Replace(SourceText, "%SYYYY", CStr(dtStartTime.Year))
        ' MMM and ddd produce abbreviated month and day names from the current culture.
        SourceText = Replace(SourceText, "%SMMM", dtStartTime.ToString("MMM"))
        SourceText = Replace(SourceText, "%SDDD", dtStartTime.ToString("ddd"))

        ' These replacements must follow %SMMM and %SDDD, because those tokens begin with %SMM and
        ' %SDD. Reversed, "%SMMM" for March would become "03M". D2 pads to two digits, so 3
        ' becomes "03".
        SourceText = Replace(SourceText, "%SMM", dtStartTime.Month.ToString("D2"))
        SourceText = Replace(SourceText, "%SDD", dtStartTime.Day.ToString("D2"))
        SourceText = Replace(SourceText, "%SHH", dtStartTime.Hour.ToString("D2"))
        ' Strings.Replace compares case-sensitively by default, which keeps %Smm (minute) apart
        ' from %SMM (month).
        SourceText = Replace(SourceText, "%Smm", dtStartTime.Minute.ToString("D2"))
        SourceText = Replace(SourceText, "%Sss", dtStartTime.Second.ToString("D2"))

        ' Repeats the start-time sequence and ordering for the end time.
        SourceText = Replace(SourceText, "%EYYYY", CStr(dtEndTime.Year))
        SourceText = Replace(SourceText, "%EMMM", dtEndTime.ToString("MMM"))
        SourceText = Replace(SourceText, "%EDDD", dtEndTime.ToString("ddd"))

        SourceText = Replace(SourceText, "%EMM", dtEndTime.Month.ToString("D2"))
        SourceText = Replace(SourceText, "%EDD", dtEndTime.Day.ToString("D2"))
        SourceText = Replace(SourceText, "%EHH", dtEndTime.Hour.ToString("D2"))
        SourceText = Replace(SourceText, "%Emm", dtEndTime.Minute.ToString("D2"))
        SourceText = Replace(SourceText, "%Ess", dtEndTime.Second.ToString("D2"))

        ' Inserted last, so any % tokens inside the log name are left as literal text.
        SourceText = Replace(SourceText, "%LN", LogName)
        SourceText = SanitizeFilename(SourceText)
        Return SourceText
    End Function

End Class
