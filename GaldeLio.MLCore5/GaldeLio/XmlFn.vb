Imports GaldeLio.MLCore5
Imports System.Xml.Linq
Imports System.ComponentModel
Imports System.Xml.XPath
Imports System.Xml

Namespace Global.GaldeLio
''' <summary>
''' Various XML-related functions as extension methods
''' </summary>
Public Module XmlFn

#Region "Reading"

    ''' <summary>
    ''' Returns the string value of the given XML element's child element with the given name, or defaultValue if there's no such child.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ReadXmlValue(parent As XElement, valueName As XName, defaultValue As String) As String
        ' A Nothing parent returns the default instead of throwing, so reads can be chained onto
        ' sections that may be absent.
        If parent Is Nothing Then Return defaultValue

        Try
            Dim elem = parent.Element(valueName)
            If elem Is Nothing Then Return defaultValue

            ' An element that exists but is empty returns "", not the default.
            Return elem.Value
        Catch ex As Exception
            ' Any failure while reading falls back to the default, so callers never see an
            ' exception from here.
            Return defaultValue
        End Try
    End Function

    ''' <summary>
    ''' Returns the value of the given XML element's child element with the given name, or defaultValue if there's no such child.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ReadXmlValue(Of T As Structure)(parent As XElement, valueName As XName, defaultValue As T) As T
        If parent Is Nothing Then Return defaultValue

        Try
            Dim elem = parent.Element(valueName)
            If elem Is Nothing Then Return defaultValue

            ' Enum names match without regard to case. Numeric text such as "3" is also accepted
            ' by Enum.TryParse, even if no member has that value.
            If GetType(T).IsEnum Then
                ' TryParse needs a variable to fill. Its starting value is overwritten, and on
                ' failure the default is returned instead.
                Dim result As T = Activator.CreateInstance(Of T)()
                If [Enum].TryParse(elem.Value, True, result) Then
                    Return result
                Else
                    Return defaultValue
                End If
            ElseIf GetType(T) Is GetType(TimeSpan) Then
                ' TimeSpan and Guid go through their type converters, e.g. "01:30:00" gives 1 hour
                ' 30 minutes. Malformed text throws here and the default is returned.
                Return DirectCast(TypeDescriptor.GetConverter(GetType(T)).ConvertFromString(elem.Value), T)
            ElseIf GetType(T) Is GetType(Guid) Then
                Return DirectCast(TypeDescriptor.GetConverter(GetType(T)).ConvertFromString(elem.Value), T)
            ElseIf GetType(T) Is GetType(Integer) Then
                ' Blank integer text reads as 0 rather than the default. This also writes "0" into
                ' the element, so the caller's tree is changed.
                If String.IsNullOrWhiteSpace(elem.Value) Then elem.Value = "0"
                ' VB conversion rules apply, e.g. "12" gives 12. Text that does not convert throws
                ' and returns the default.
                Return CTypeDynamic(Of T)(elem.Value)
            ElseIf GetType(T) Is GetType(Decimal) OrElse GetType(T) Is GetType(Double) OrElse GetType(T) Is GetType(Single) Then
                Return DirectCast(Convert.ChangeType(elem.Value, GetType(T), System.Globalization.CultureInfo.InvariantCulture), T)
            Else
                Return CTypeDynamic(Of T)(elem.Value)
            End If
        Catch ex As Exception
            Return defaultValue
        End Try
    End Function

    ''' <summary>
    ''' The XPath is evaluated from the document root, and the first match is used. A document with
    ''' no root fails inside the Try and returns the default.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function ReadSettingFromXml(Of T As Structure)(settingsXml As XDocument, settingPath As String, defaultValue As T) As T
        If settingsXml Is Nothing Then Return defaultValue

        Try
            Dim el As XElement = settingsXml.Root.XPathSelectElement(settingPath)
            If el Is Nothing Then Return defaultValue

            If GetType(T).IsEnum Then
                Dim result As T = Activator.CreateInstance(Of T)()
                If [Enum].TryParse(el.Value, True, result) Then
                    Return result
                Else
                    Return defaultValue
                End If
            ElseIf GetType(T) Is GetType(TimeSpan) Then
                Return DirectCast(TypeDescriptor.GetConverter(GetType(T)).ConvertFromString(el.Value), T)
            ElseIf GetType(T) Is GetType(Guid) Then
                Return DirectCast(TypeDescriptor.GetConverter(GetType(T)).ConvertFromString(el.Value), T)
            ElseIf GetType(T) Is GetType(Decimal) OrElse GetType(T) Is GetType(Double) OrElse GetType(T) Is GetType(Single) Then
                Return DirectCast(Convert.ChangeType(el.Value, GetType(T), System.Globalization.CultureInfo.InvariantCulture), T)
            Else
                ' Unlike the XElement overload, blank integer text is not mapped to 0. The
                ' conversion of "" fails, so the default is returned.
                Return CTypeDynamic(Of T)(el.Value)
            End If
        Catch ex As Exception
            Return defaultValue
        End Try
    End Function

    ''' <summary>
    ''' The XPath is evaluated relative to the given element, not the document root.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function ReadSettingFromXml(Of T As Structure)(settingsXml As XElement, settingPath As String, defaultValue As T) As T
        If settingsXml Is Nothing Then Return defaultValue
        Try

            Dim el = settingsXml.XPathSelectElement(settingPath)
            If el Is Nothing Then Return defaultValue

            If GetType(T).IsEnum Then
                Dim result As T = Activator.CreateInstance(Of T)()
                If [Enum].TryParse(el.Value, True, result) Then
                    Return result
                Else
                    Return defaultValue
                End If
            ElseIf GetType(T) Is GetType(TimeSpan) Then
                Return DirectCast(TypeDescriptor.GetConverter(GetType(T)).ConvertFromString(el.Value), T)
            ElseIf GetType(T) Is GetType(Guid) Then
                Return DirectCast(TypeDescriptor.GetConverter(GetType(T)).ConvertFromString(el.Value), T)
            ElseIf GetType(T) Is GetType(Integer) Then
                ' Blank integer text reads as 0 and is also written back into the element.
                If String.IsNullOrWhiteSpace(el.Value) Then el.Value = "0"
                Return CTypeDynamic(Of T)(el.Value)

            ElseIf GetType(T) Is GetType(Decimal) OrElse GetType(T) Is GetType(Double) OrElse GetType(T) Is GetType(Single) Then
                Return DirectCast(Convert.ChangeType(el.Value, GetType(T), System.Globalization.CultureInfo.InvariantCulture), T)
            Else
                Return CTypeDynamic(Of T)(el.Value)
            End If
        Catch ex As Exception
            Return defaultValue
        End Try
    End Function

    ''' <summary>
    ''' A matched but empty element returns "", not the default.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function ReadSettingFromXml(settingsXml As XDocument, settingPath As String, defaultValue As String) As String
        If settingsXml Is Nothing Then Return defaultValue

        Try

            Dim el As XElement = settingsXml.Root.XPathSelectElement(settingPath)
            If el Is Nothing Then Return defaultValue

            Return el.Value
        Catch ex As Exception
            Return defaultValue
        End Try
    End Function

    ''' <summary>
    ''' The XPath here is relative to the given element, and an empty match returns "".
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function ReadSettingFromXml(settingsXml As XElement, settingPath As String, defaultValue As String) As String
        If settingsXml Is Nothing Then Return defaultValue

        Try

            Dim el As XElement = settingsXml.XPathSelectElement(settingPath)
            If el Is Nothing Then Return defaultValue

            Return el.Value
        Catch ex As Exception
            Return defaultValue
        End Try
    End Function

    ''' <summary>
    ''' Returns the first child with this name, appending a new empty child at the end if there is
    ''' none. Later duplicates are ignored, and a Nothing source returns Nothing.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetOrCreateElement(source As XElement, nodeName As XName) As XElement
        If source Is Nothing Then
            Return Nothing
        End If

        Dim result = source.Elements(nodeName).FirstOrDefault()

        If result Is Nothing Then
            result = New XElement(nodeName)
            source.Add(result)
        End If

        Return result
    End Function

    ''' <summary>
    ''' Returns the element(s) with given local name, irrespective of XML namespace
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function ElementsAnyNs(Of T As XContainer)(source As IEnumerable(Of T), localName As String) As IEnumerable(Of XElement)
        ' Only LocalName is compared, so same-named elements from different namespaces all match,
        ' in document order.
        Return source.Elements().Where(Function(e) e.Name.LocalName = localName)
    End Function

    ''' <summary>
    ''' Returns the first element with given local name, irrespective of XML namespace
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function ElementAnyNs(Of T As XContainer)(source As IEnumerable(Of T), localName As String) As XElement
        ' Returns the first match in document order across all sources, or Nothing if there is
        ' none.
        Return source.Elements().Where(Function(e) e.Name.LocalName = localName).FirstOrDefault()
    End Function

    ''' <summary>
    ''' Returns the element(s) with given local name, irrespective of XML namespace
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function ElementsAnyNs(source As XElement, localName As String) As IEnumerable(Of XElement)
        ' Only LocalName is compared, so namespaces are ignored.
        Return source.Elements().Where(Function(e) e.Name.LocalName = localName)
    End Function

    ''' <summary>
    ''' Returns the first element with given local name, irrespective of XML namespace
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function ElementAnyNs(source As XElement, localName As String) As XElement
        ' Returns the first direct child with this local name, or Nothing.
        Return source.Elements().Where(Function(e) e.Name.LocalName = localName).FirstOrDefault()
    End Function

#End Region

#Region "Creating"

    ''' <summary>
    ''' Creates an XElement with the given boolean value
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToXElement(value As Boolean, nodeName As XName) As XElement
        ' A missing or blank name yields Nothing. Callers can pass the result into XElement
        ' content, where a null item is skipped.
        If nodeName Is Nothing OrElse String.IsNullOrWhiteSpace(nodeName.LocalName) Then
            Return Nothing
        End If

        ' Written in XML form as "true" or "false", which the readers convert back.
        Return New XElement(nodeName, value)
    End Function

    ''' <summary>
    ''' Creates an XElement with the given integer value
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToXElement(value As Integer, nodeName As XName) As XElement
        If nodeName Is Nothing OrElse String.IsNullOrWhiteSpace(nodeName.LocalName) Then
            Return Nothing
        End If

        Return New XElement(nodeName, value)
    End Function

    ''' <summary>
    ''' Creates an XElement with the given decimal value
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToXElement(value As Decimal, nodeName As XName) As XElement
        If nodeName Is Nothing OrElse String.IsNullOrWhiteSpace(nodeName.LocalName) Then
            Return Nothing
        End If

        ' Numbers are written culture-invariant, e.g. 1.5 becomes "1.5" whatever the machine
        ' locale.
        Return New XElement(nodeName, value)
    End Function

    ''' <summary>
    ''' Creates an XElement with the given short value
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToXElement(value As Short, nodeName As XName) As XElement
        If nodeName Is Nothing OrElse String.IsNullOrWhiteSpace(nodeName.LocalName) Then
            Return Nothing
        End If

        Return New XElement(nodeName, value)
    End Function

    ''' <summary>
    ''' Creates an XElement with the given single precision float value
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToXElement(value As Single, nodeName As XName) As XElement
        If nodeName Is Nothing OrElse String.IsNullOrWhiteSpace(nodeName.LocalName) Then
            Return Nothing
        End If

        Return New XElement(nodeName, value)
    End Function

    ''' <summary>
    ''' Creates an XElement with the given double precision float value
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToXElement(value As Double, nodeName As XName) As XElement
        If nodeName Is Nothing OrElse String.IsNullOrWhiteSpace(nodeName.LocalName) Then
            Return Nothing
        End If

        Return New XElement(nodeName, value)
    End Function

    ''' <summary>
    ''' Creates an XElement with the given timespan value
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToXElement(value As TimeSpan, nodeName As XName) As XElement
        ' Only a Nothing name is rejected here.
        If nodeName Is Nothing Then
            Return Nothing
        End If

        ' Uses the constant "c" format, e.g. 1 day 2 hours becomes "1.02:00:00". The TimeSpan
        ' reader accepts this form.
        Return New XElement(nodeName, value.ToString("c"))
    End Function

    ''' <summary>
    ''' Creates an XElement with the given DateTime value
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToXElement(value As DateTime, nodeName As XName) As XElement
        ' DateTime.MinValue counts as "no value", so no element is produced and the node is left
        ' out.
        If value = DateTime.MinValue Then
            Return Nothing
        End If

        ' Written as UTC with a trailing Z, so local times are converted before writing.
        Return New XElement(nodeName, XmlConvert.ToString(value, XmlDateTimeSerializationMode.Utc))
    End Function


    ''' <summary>
    ''' Creates an XElement with the given string value, or Nothing if the value is whitespace
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToXElement(value As String, nodeName As XName) As XElement
        ' Empty or whitespace-only text produces no element at all, so such values do not survive
        ' a write.
        If String.IsNullOrWhiteSpace(value) Then
            Return Nothing
        End If

        Return New XElement(nodeName, value)
    End Function

    ''' <summary>
    ''' Creates an XElement with the given string value, or Nothing if the value is whitespace
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToXElement(value As String, nodeName As XName, ParamArray attributes As XAttribute()) As XElement
        If String.IsNullOrWhiteSpace(value) Then
            Return Nothing
        End If

        Dim result = New XElement(nodeName, value)
        ' The new element has no attributes, so this simply adds the given ones.
        result.ReplaceAttributes(attributes)
        Return result
    End Function

    ''' <summary>
    ''' Creates an XElement with the given string value in an XCData node, or Nothing if the value is whitespace
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToXElementCData(value As String, nodeName As XName) As XElement
        If String.IsNullOrWhiteSpace(value) Then
            Return Nothing
        End If

        ' CDATA keeps markup characters in the value unescaped in the saved text.
        Return New XElement(nodeName, New XCData(value))
    End Function

    ''' <summary>
    ''' Creates an XElement with the given string value in an XCData node, or Nothing if the value is whitespace
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToXElementCData(value As String, nodeName As XName, ParamArray attributes As XAttribute()) As XElement
        If String.IsNullOrWhiteSpace(value) Then
            Return Nothing
        End If

        Dim result = New XElement(nodeName, New XCData(value))
        result.ReplaceAttributes(attributes)
        Return result
    End Function

    ''' <summary>
    ''' Creates an XElement with the given Enum value
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToXElement(value As [Enum], nodeName As XName) As XElement
        ' Written by member name, e.g. LogState.Running becomes "Running". The case-insensitive
        ' enum readers parse this back.
        Return New XElement(nodeName, value.ToString())
    End Function

#End Region

End Module
End Namespace
