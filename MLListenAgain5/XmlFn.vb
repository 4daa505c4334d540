Imports System.Xml.XPath

''' <summary>
''' General helper functions used across all XML applications.
''' </summary>
''' <remarks>
''' <para>These functions are used for reading text value of XML elements. All of the functions
''' should be able to handle XElement objects that are Nothing. This allows reading a non-existing
''' value from the XML file. This can occur when a setting or value is missing from an older
''' XML input file.</para>
''' </remarks>
Friend Module XmlFn

#Region "Read XElement element values"

    Public Function ReadXmlValue(parent As XElement, valueName As XName, defaultValue As String) As String
        If parent Is Nothing Then Return defaultValue

        Try
            ' Element matches the exact name including its namespace, unlike ElementAnyNs, which
            ' matches on local name only.
            Dim valueElement As XElement = parent.Element(valueName)
            If valueElement Is Nothing Then Return defaultValue

            Return valueElement.Value
        Catch ex As Exception
            Return defaultValue
        End Try
    End Function

    ''' <summary>
    ''' Function for mapping string to different value types
    ''' </summary>
    ''' <typeparam name="T">Type of setting to read from XML</typeparam>
    ''' <param name="parent">Parent XElement to query</param>
    ''' <param name="valueName">Name of the setting value to read</param>
    ''' <param name="defaultValue">Default value returned if setting is not found or there is exception</param>
    ''' <returns>The setting - or default value if no setting is found</returns>
    Public Function ReadXmlValue(Of T As Structure)(parent As XElement, valueName As XName, defaultValue As T) As T
        If parent Is Nothing Then Return defaultValue

        Try
            Dim valueElement As XElement = parent.Element(valueName)
            If valueElement Is Nothing Then Return defaultValue

            If GetType(T).IsEnum Then
                ' The created instance only gives TryParse an initialized variable to write into.
                ' Its value is never returned.
                Dim enumValue As T = Activator.CreateInstance(Of T)()
                ' TryParse ignores case and also accepts numeric text, including numbers that
                ' match no defined constant.
                If [Enum].TryParse(valueElement.Value, True, enumValue) Then
                    Return enumValue
                Else
                    Return defaultValue
                End If
            ElseIf GetType(T) Is GetType(TimeSpan) Then
                ' The converter accepts the "c" format written by ToXElement(TimeSpan). Text it
                ' cannot parse throws and ends in the catch, returning defaultValue.
                Return DirectCast(System.ComponentModel.TypeDescriptor.GetConverter(GetType(T)).ConvertFromString(valueElement.Value), T)
            ElseIf GetType(T) Is GetType(Guid) Then
                Return DirectCast(System.ComponentModel.TypeDescriptor.GetConverter(GetType(T)).ConvertFromString(valueElement.Value), T)
            ElseIf GetType(T) Is GetType(Integer) Then
                ' A blank Integer element is rewritten to "0" in the source XML itself. So an
                ' empty element such as <Count/> reads as 0, not defaultValue, and the document
                ' now holds 0.
                If String.IsNullOrWhiteSpace(valueElement.Value) Then valueElement.Value = "0"
                Dim intValue As T = CTypeDynamic(Of T)(valueElement.Value)
                Return intValue
            Else
                ' Any value that cannot be converted to T throws, and the catch returns
                ' defaultValue.
                If GetType(T) Is GetType(Double) OrElse GetType(T) Is GetType(Single) OrElse GetType(T) Is GetType(Decimal) Then Return DirectCast(Convert.ChangeType(valueElement.Value, GetType(T), System.Globalization.CultureInfo.InvariantCulture), T)
                Return CTypeDynamic(Of T)(valueElement.Value)
            End If
        Catch ex As Exception
            Return defaultValue
        End Try
    End Function

#Region "Read Setting from XML file"

    Public Function ReadSettingFromXml(Of T As Structure)(settingsXml As XDocument, settingPath As String, defaultValue As T) As T
        If settingsXml Is Nothing Then Return defaultValue

        Try
            ' A document with no root throws here and returns defaultValue through the catch. The
            ' XPath is evaluated with the root element as its context node.
            Dim settingElement As XElement = settingsXml.Root.XPathSelectElement(settingPath)
            If settingElement Is Nothing Then Return defaultValue

            If GetType(T).IsEnum Then
                Dim enumValue As T = Activator.CreateInstance(Of T)()
                If [Enum].TryParse(settingElement.Value, True, enumValue) Then
                    Return enumValue
                Else
                    Return defaultValue
                End If
            ElseIf GetType(T) Is GetType(TimeSpan) Then
                Return DirectCast(System.ComponentModel.TypeDescriptor.GetConverter(GetType(T)).ConvertFromString(settingElement.Value), T)
            ElseIf GetType(T) Is GetType(Guid) Then
                Return DirectCast(System.ComponentModel.TypeDescriptor.GetConverter(GetType(T)).ConvertFromString(settingElement.Value), T)
            Else
                ' This overload has no Integer branch, so a blank Integer value fails conversion
                ' and returns defaultValue. The XElement overload returns 0 in that case.
                Return CTypeDynamic(Of T)(settingElement.Value)
            End If
        Catch ex As Exception
            Return defaultValue
        End Try
    End Function

    ''' <summary>
    ''' Read setting value from settings XML, and return default value if not found.
    ''' </summary>
    ''' <param name="settingsXml">XElement containing the settings.</param>
    ''' <param name="settingPath">Name of the setting.</param>
    ''' <param name="defaultValue">Value returned if setting value is not found or is not valid.</param>
    ''' <returns><see cref="String"/> value of the setting.</returns>
    Public Function ReadSettingFromXml(settingsXml As XElement, settingPath As String, defaultValue As String) As String
        If settingsXml Is Nothing Then Return defaultValue

        Try
            Dim settingElement As XElement = settingsXml.XPathSelectElement(settingPath)
            If settingElement Is Nothing Then Return defaultValue

            Return settingElement.Value
        Catch ex As Exception
            Return defaultValue
        End Try
    End Function

    ''' <summary>
    ''' Read setting value from settings XML, and return default value if not found.
    ''' </summary>
    ''' <typeparam name="T">Type of setting to read from XML</typeparam>
    ''' <param name="settingsXml">XElement containing the settings.</param>
    ''' <param name="settingPath">Name of the setting to read, represented as an XPath expression.</param>
    ''' <param name="defaultValue">Value returned if setting value is not found or is not valid.</param>
    ''' <returns>Value of the type specified by the defaultValue.</returns>
    Public Function ReadSettingFromXml(Of T As Structure)(settingsXml As XElement, settingPath As String, defaultValue As T) As T
        If settingsXml Is Nothing Then Return defaultValue

        Try
            Dim settingElement As XElement = settingsXml.XPathSelectElement(settingPath)
            If settingElement Is Nothing Then Return defaultValue

            If GetType(T).IsEnum Then
                Dim enumValue As T = Activator.CreateInstance(Of T)()
                If [Enum].TryParse(settingElement.Value, True, enumValue) Then
                    Return enumValue
                Else
                    Return defaultValue
                End If
            ElseIf GetType(T) Is GetType(TimeSpan) Then
                Return DirectCast(System.ComponentModel.TypeDescriptor.GetConverter(GetType(T)).ConvertFromString(settingElement.Value), T)
            ElseIf GetType(T) Is GetType(Guid) Then
                Return DirectCast(System.ComponentModel.TypeDescriptor.GetConverter(GetType(T)).ConvertFromString(settingElement.Value), T)
            ElseIf GetType(T) Is GetType(Integer) Then
                If String.IsNullOrWhiteSpace(settingElement.Value) Then settingElement.Value = "0"
                Dim intValue As T = CTypeDynamic(Of T)(settingElement.Value)
                Return intValue
            Else
                Return CTypeDynamic(Of T)(settingElement.Value)
            End If
        Catch ex As Exception
            Return defaultValue
        End Try
    End Function

    ''' <summary>
    ''' Read setting value from settings XML, and return default value if not found.
    ''' </summary>
    ''' <param name="settingsXml">XDocument containing parsed XDocument.</param>
    ''' <param name="settingPath">Name of the setting.</param>
    ''' <param name="defaultValue">Value returned if setting value is not found or is not valid.</param>
    ''' <returns><see cref="String"/> value of the setting.</returns>
    Public Function ReadSettingFromXml(settingsXml As XDocument, settingPath As String, defaultValue As String) As String
        If settingsXml Is Nothing Then Return defaultValue

        Try
            Dim settingElement As XElement = settingsXml.Root.XPathSelectElement(settingPath)
            If settingElement Is Nothing Then Return defaultValue

            Return settingElement.Value
        Catch ex As Exception
            Return defaultValue
        End Try
    End Function

#End Region


#End Region

#Region "Styling XML data nodes"


    Public Function GetOrCreateElement(source As XElement, nodeName As XName) As XElement
        ' A Nothing source gives Nothing and adds no element.
        If source Is Nothing Then Return Nothing

        ' If several children share the name, the first is reused. A new child is appended only
        ' when none exists.
        Dim result As XElement = source.Elements(nodeName).FirstOrDefault
        If result Is Nothing Then
            result = New XElement(nodeName)
            source.Add(result)
        End If

        Return result
    End Function

    Public Function ElementsAnyNs(Of T As XContainer)(source As IEnumerable(Of T), localName As String) As IEnumerable(Of XElement)
        ' Children of every container in source are searched. The match ignores namespaces, so
        ' elements with the same local name in different namespaces are all returned.
        Return source.Elements.Where(Function(e) e.Name.LocalName = localName)
    End Function

    Public Function ElementAnyNs(Of T As XContainer)(source As IEnumerable(Of T), localName As String) As XElement
        Return source.Elements.Where(Function(e) e.Name.LocalName = localName).FirstOrDefault
    End Function

    Public Function ElementsAnyNs(source As XElement, localName As String) As IEnumerable(Of XElement)
        Return source.Elements.Where(Function(e) e.Name.LocalName = localName)
    End Function

    Public Function ElementAnyNs(source As XElement, localName As String) As XElement
        Return source.Elements.Where(Function(e) e.Name.LocalName = localName).FirstOrDefault
    End Function

#End Region

    Public Function ToXElement(value As Boolean, nodeName As XName) As XElement
        ' Returning Nothing lets callers pass the result straight to XElement.Add, which ignores
        ' Nothing content, so the setting is simply not written.
        If nodeName Is Nothing OrElse String.IsNullOrWhiteSpace(nodeName.LocalName) Then Return Nothing
        Return New XElement(nodeName, value)
    End Function

    Public Function ToXElement(value As Integer, nodeName As XName) As XElement
        If nodeName Is Nothing OrElse String.IsNullOrWhiteSpace(nodeName.LocalName) Then Return Nothing
        Return New XElement(nodeName, value)
    End Function

    Public Function ToXElement(value As Decimal, nodeName As XName) As XElement
        If nodeName Is Nothing OrElse String.IsNullOrWhiteSpace(nodeName.LocalName) Then Return Nothing
        Return New XElement(nodeName, value)
    End Function

    Public Function ToXElement(value As Short, nodeName As XName) As XElement
        If nodeName Is Nothing OrElse String.IsNullOrWhiteSpace(nodeName.LocalName) Then Return Nothing
        Return New XElement(nodeName, value)
    End Function

    Public Function ToXElement(value As Single, nodeName As XName) As XElement
        If nodeName Is Nothing OrElse String.IsNullOrWhiteSpace(nodeName.LocalName) Then Return Nothing
        Return New XElement(nodeName, value)
    End Function

    Public Function ToXElement(value As Double, nodeName As XName) As XElement
        If nodeName Is Nothing OrElse String.IsNullOrWhiteSpace(nodeName.LocalName) Then Return Nothing
        Return New XElement(nodeName, value)
    End Function

    Public Function ToXElement(value As TimeSpan, nodeName As XName) As XElement
        If nodeName Is Nothing Then Return Nothing
        ' The "c" format is culture-independent, for example 1 day 2 h 30 min becomes
        ' "1.02:30:00". The TimeSpan reading branch parses it back.
        Return New XElement(nodeName, value.ToString("c"))
    End Function

    ''' <summary>
    ''' Write non-default values to XElement. Returns Nothing if value equals DateTime.MinValue.
    ''' </summary>
    Public Function ToXElement(value As Date, nodeName As XName) As XElement
        ' MinValue counts as "not set" and the element is omitted.
        If value = Date.MinValue Then Return Nothing
        ' Utc mode converts local and unspecified kinds to UTC before writing.
        Return New XElement(nodeName, System.Xml.XmlConvert.ToString(value, System.Xml.XmlDateTimeSerializationMode.Utc))
    End Function

    Public Function ToXElement(value As String, nodeName As XName) As XElement
        ' Whitespace-only text is not written, so reading it back yields the caller's defaultValue
        ' instead of blank text.
        If String.IsNullOrWhiteSpace(value) Then Return Nothing
        Return New XElement(nodeName, value)
    End Function

    Public Function ToXElement(value As String, nodeName As XName, ParamArray attributes() As XAttribute) As XElement
        If String.IsNullOrWhiteSpace(value) Then Return Nothing
        Dim result As XElement = New XElement(nodeName, value)
        ' Any attributes already present are replaced by the given ones. With no attributes
        ' passed, the array is empty.
        result.ReplaceAttributes(attributes)
        Return result
    End Function

    Public Function ToXElementCData(value As String, nodeName As XName) As XElement
        If String.IsNullOrWhiteSpace(value) Then Return Nothing
        ' CDATA keeps markup characters in the text readable in the file instead of escaping them.
        Return New XElement(nodeName, New XCData(value))
    End Function

    Public Function ToXElementCData(value As String, nodeName As XName, ParamArray attributes() As XAttribute) As XElement
        If String.IsNullOrWhiteSpace(value) Then Return Nothing
        Dim result As XElement = New XElement(nodeName, New XCData(value))
        result.ReplaceAttributes(attributes)
        Return result
    End Function

    Public Function ToXElement(value As [Enum], nodeName As XName) As XElement
        ' Defined constants are written by name, and undefined values as numbers. Enum.TryParse in
        ' the readers accepts both forms.
        Return New XElement(nodeName, value.ToString)
    End Function

End Module
