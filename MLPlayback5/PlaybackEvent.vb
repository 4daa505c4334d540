' Describes one serializable playback event, with its type, subtype, source, text fields and an
' optional end time. It builds the event's row for a ListView.
Option Strict On
Option Explicit On

Imports GaldeLio.MLCore5

<Serializable()> Public Class PlaybackEvent
    Public Property DatabaseID As Integer
    Public Property Type As [Event].EventTypeEnum
    Public Property SubType As [Event].EventSubTypeEnum
    Public Property Source As Integer
    Public Property TypeText As String
    Public Property Description As String
    Public Property Title As String
    Public Property Artist As String
    Public Property StartTime As DateTime
    Public Property EndTime As DateTime? = Nothing

    Public ReadOnly Property DisplayText As String
        Get
            ' VB string comparison treats Nothing as "", so both Title and Artist must be
            ' non-empty; otherwise the Description is shown.
            If Title > "" AndAlso Artist > "" Then
                Return String.Format("{0} by {1}", Title, Artist)
            Else
                Return Me.Description
            End If
        End Get
    End Property

    ''' <summary>
    ''' The search list's row: Start, End, Length, Type, SubType and Description, with the event as its Tag.
    ''' </summary>
    Public Function GetListViewItem() As ListViewItem
        ' The backslashes make the colons literal instead of the culture's time separator, and HH
        ' gives a 24-hour clock after the culture's short date.
        Dim timeFormat = Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern & " HH\:mm\:ss"
        Dim item As New ListViewItem(StartTime.ToString(timeFormat))
        If EndTime.HasValue Then
            item.SubItems.Add(EndTime.Value.ToString(timeFormat))
            ' The hh specifier shows only the hours component, so a span of 25 hours displays as
            ' 01:00:00.
            item.SubItems.Add((EndTime.Value - StartTime).ToString("hh\:mm\:ss"))
        Else
            ' Two blank cells keep the Type, SubType and Description columns in place when there
            ' is no end time.
            item.SubItems.Add("")
            item.SubItems.Add("")
        End If
        item.SubItems.Add(If(String.IsNullOrEmpty(TypeText), Type.ToString, TypeText))
        item.SubItems.Add([Event].DescriptionFromSubType(SubType))
        item.SubItems.Add(DisplayText)
        ' The row carries the event itself so a selected row leads back to its event.
        item.Tag = Me
        Return item
    End Function

End Class
