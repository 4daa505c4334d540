' Reads attributes placed on enum constants by reflection, looking up the field whose name matches
' the constant's ToString text. GetEnumDescription and GetEnumOrder feed EnumComboItem, which
' computes a caption and a sort order once at construction. This lets enum lists show descriptions
' and sort by a declared order instead of by the underlying value. Constants without these
' attributes fall back to their name and their integer value.
Imports System.ComponentModel
Imports System.Reflection

Public Module EnumFunctions

    ''' <summary>
    ''' Returns the first attribute instance for an Enum constant
    ''' </summary>
    ''' <typeparam name="T">Type of attribute to search for</typeparam>
    ''' <param name="enumConstant">The enum constant whose attribute is requested. It has to be supported by an attribute decoration.</param>
    ''' <returns>Instance of the attribute or default(T) if no decoration was found.</returns>
    Public Function GetFirstAttribute(Of T As Attribute)(ByVal enumConstant As [Enum]) As T
        ' A flags combination or an undefined value gives a number or a comma list from ToString,
        ' so GetField finds no field and the lookup fails.
        Dim field As FieldInfo = enumConstant.GetType().GetField(enumConstant.ToString())
        If field Is Nothing Then Return Nothing

        Dim attriType As Type = GetType(T)
        Dim attributes As Attribute() = field.GetCustomAttributes(GetType(T), False)
        If attributes.Length > 0 Then
            Return DirectCast(attributes(0), T)
        Else
            Return Nothing
        End If
    End Function

    Public Function GetEnumDescription(ByVal enumConstant As [Enum]) As String
        Dim field As FieldInfo = enumConstant.GetType().GetField(enumConstant.ToString())
        ' An empty caption marks a value with no matching field. A defined constant without a
        ' Description falls through to its name below.
        If field Is Nothing Then Return ""

        Dim attributes As DescriptionAttribute() = field.GetCustomAttributes(GetType(DescriptionAttribute), False)
        If attributes.Length > 0 Then
            Return attributes(0).Description
        Else
            Return enumConstant.ToString()
        End If
    End Function

    Public Function GetEnumOrder(ByVal enumConstant As [Enum]) As Integer
        Dim field As FieldInfo = enumConstant.GetType().GetField(enumConstant.ToString())
        ' -1 is returned only when no field matches, so such values sort ahead of constants with
        ' non-negative orders.
        If field Is Nothing Then Return -1

        Dim attributes As EnumOrderAttribute() = field.GetCustomAttributes(GetType(EnumOrderAttribute), False)
        If attributes.Length > 0 Then
            Return attributes(0).Order
        Else
            ' For example, a constant equal to 3 with no EnumOrder sorts as 3, so attributed and
            ' plain constants share one numeric scale.
            Return Convert.ToInt32(enumConstant)
        End If
    End Function

    '  Short form for EnumFunctions.GetEnumDescription(Enum)
    Public Function EnumDescription(ByVal value As [Enum]) As String
        Return GetEnumDescription(value)
    End Function

    '  Short form for EnumFunctions.GetFirstAttribute(Enum)
    Public Function FirstAttribute(Of T As Attribute)(ByVal value As [Enum]) As T
        Return GetFirstAttribute(Of T)(value)
    End Function

    ''' <summary>
    ''' AllowMultiple False keeps a constant to at most one declared order.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Field, AllowMultiple:=False)> _
    Public Class EnumOrderAttribute
        Inherits Attribute
        Public Property Order As Integer
    End Class
End Module

''' <summary>
''' Data class for holding information for combo boxes of enum values
''' </summary>
Public Class EnumComboItem
    Implements IComparable(Of EnumComboItem)

    Private ReadOnly _Caption As String = ""
    Private ReadOnly _EnumValue As [Enum]
    Private _SortOrder As Integer

    Public ReadOnly Property Caption As String
        Get
            Return _Caption
        End Get
    End Property

    Public ReadOnly Property EnumValue As [Enum]
        Get
            Return _EnumValue
        End Get
    End Property

    Public ReadOnly Property SortOrder As Integer
        Get
            Return _SortOrder
        End Get
    End Property

    Public Sub New(newType As [Enum])
        _EnumValue = newType
        ' Caption and order are fixed here, so later attribute lookups are never repeated.
        _Caption = GetEnumDescription(EnumValue)
        _SortOrder = GetEnumOrder(EnumValue)
    End Sub

    Public Overrides Function ToString() As String
        Return _Caption
    End Function

    ''' <summary>
    ''' Other must not be Nothing, because its SortOrder is read directly. Equal orders return 0,
    ''' and List.Sort does not keep their original order.
    ''' </summary>
    Public Function CompareTo(other As EnumComboItem) As Integer Implements IComparable(Of EnumComboItem).CompareTo
        If other.SortOrder < _SortOrder Then
            Return 1
        ElseIf other.SortOrder > _SortOrder Then
            Return -1
        Else
            Return 0
        End If
    End Function
End Class
