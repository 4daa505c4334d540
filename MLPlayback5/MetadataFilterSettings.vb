' Stores Boolean filter flags in a dictionary, keyed by a composite text key made from server,
' log, scope, event type and subtype. Set adds a filter or updates one, and Get looks it up by
' rebuilding the same key. ToXml writes each filter as a metadataFilter element under an xml root.
' FromXml reads these elements back through FillFromXElement and re-keys them with Key. Parse
' errors are swallowed at every level, so bad input gives fewer filters rather than an exception.
Imports System.Xml.Linq

Public Class MetadataFilterSettings
  ''' <summary>
  ''' Joins the key parts, so none of the parts may contain this text without breaking the split in
  ''' FillFromXElement.
  ''' </summary>
  Private Const KEY_SEPERATOR As String = "###"

  Public Class MetadataFilter

    Public ServerName As String
    Public LogId As Integer
    Public Scope As Integer

    Public Sub New()
    End Sub

#Region "Properties"

    Public ReadOnly Property Key As String
      Get
        ' With server "srv", log 5, scope 2, type 3 and subtype "x", the key is
        ' "SRV###5###2###3###x". The server is upper-cased so lookups ignore its case.
        Return String.Format("{1}{0}{2}{0}{3}{0}{4}{0}{5}", KEY_SEPERATOR, ServerName.ToUpper, LogId, Scope, EventType, EventSubType)
      End Get
    End Property

    Public Property EventType As Integer

    Public Property EventSubType As String

    Public Property Value As Boolean

#End Region

#Region "Xml Serialization/Deserialization"

    Public Function Xml() As XElement
      Dim returnElement = New XElement(XName.Get("metadataFilter", ""))
      ' ServerName, LogId and Scope are not written as elements of their own; they survive only
      ' inside the key.
      returnElement.Add(New XElement(XName.Get("key", ""), New XCData(Key)))
      returnElement.Add(New XElement(XName.Get("eventType", ""), EventType))
      returnElement.Add(New XElement(XName.Get("eventSubType", ""), New XCData(EventSubType)))
      returnElement.Add(New XElement(XName.Get("value", ""), Value))

      Return returnElement
    End Function

    Public Sub FillFromString(sourceString As String)
      If String.IsNullOrWhiteSpace(sourceString) Then
        Return
      End If

      Try
        FillFromXElement(XElement.Parse(sourceString))
      Catch ex As Exception

      End Try
    End Sub

    Public Sub FillFromXElement(x As XElement)
      If x Is Nothing Then
        Return
      End If

      Try
        ' The key is split back into its parts in the order server, log, scope. Type and subtype
        ' are read from their own elements rather than from the key.
        Dim keyElements = Split(x.Elements(XName.Get("key", "")).Value, KEY_SEPERATOR)
        ' Each field has its own Try, so a missing or non-numeric part leaves only that field at
        ' its default while the rest still load.
        Try : ServerName = keyElements(0).ToUpper : Catch : End Try
        Try : LogId = keyElements(1) : Catch : End Try
        Try : Scope = keyElements(2) : Catch : End Try

        Try : EventType = x.Elements(XName.Get("eventType", "")).Value : Catch : End Try
        Try : EventSubType = x.Elements(XName.Get("eventSubType", "")).Value : Catch : End Try
        Try : Value = x.Elements(XName.Get("value", "")).Value : Catch : End Try
      Catch ex As Exception : End Try
    End Sub

#End Region

  End Class

  ''' <summary>
  ''' Must stay keyed by each filter's Key, because Get and Set find entries by rebuilding that
  ''' text.
  ''' </summary>
  Public Property Settings As New Dictionary(Of String, MetadataFilter)

  Public Shared Function FromXml(xml As String) As MetadataFilterSettings
    Dim returnSettings As New MetadataFilterSettings()

    Try
      ' Descendants finds metadataFilter elements at any depth, not only directly under the root.
      Dim settingsElements = XElement.Parse(xml).Descendants(XName.Get("metadataFilter", ""))
      For Each x As XElement In settingsElements
        Try
          Dim setting As New MetadataFilter()
          setting.FillFromXElement(x)
          ' Add throws on a duplicate key, and the inner Catch skips that entry, so the first of
          ' two matching filters is kept.
          returnSettings.Settings.Add(setting.Key, setting)
        Catch ex As Exception
        End Try
      Next
    Catch ex As Exception
    End Try

    ' If the XML can't be parsed, an empty settings object is returned instead of Nothing.
    Return returnSettings
  End Function

  Public Function ToXml() As String
    Dim returnElement = New XElement(XName.Get("xml"))
    For Each key In Settings.Keys
      Try
        returnElement.Add(Settings(key).Xml)
      Catch ex As Exception : End Try
    Next

    Return returnElement.ToString
  End Function

  'Not serialized
  Public Function [Get](ServerName As String, LogId As String, Scope As Integer, EventType As Integer, EventSubType As String, Value As Boolean) As MetadataFilter
    ' Builds the key in the same format as MetadataFilter.Key. The Value argument plays no part in
    ' the lookup.
    Dim key = String.Format("{1}{0}{2}{0}{3}{0}{4}{0}{5}", KEY_SEPERATOR, ServerName.ToUpper, LogId, Scope, EventType, EventSubType)
    If Settings.ContainsKey(key) Then
      Return Settings(key)
    End If

    Return Nothing
  End Function

  Public Sub [Set](ServerName As String, LogId As String, Scope As Integer, EventType As Integer, EventSubType As String, Value As Boolean)
    Dim key = String.Format("{1}{0}{2}{0}{3}{0}{4}{0}{5}", KEY_SEPERATOR, ServerName.ToUpper, LogId, Scope, EventType, EventSubType)
    If Settings.ContainsKey(key) Then
      With Settings(key)
        .EventType = EventType
        .EventSubType = EventSubType
        .Value = Value
      End With
      Return
    End If

    Dim newMetadataFilter As New MetadataFilter
    With newMetadataFilter
      .ServerName = ServerName
      ' LogId comes in as a string and is converted to Integer here.
      .LogId = LogId
      .Scope = Scope
      .EventType = EventType
      .EventSubType = EventSubType
      .Value = Value
    End With

    ' New filters are added only when no filter has this key yet.
    Settings.Add(key, newMetadataFilter)
  End Sub


End Class
