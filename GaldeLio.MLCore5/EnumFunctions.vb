Imports System
Imports System.ComponentModel
Public Module EnumFunctions

    ''' <summary>
    ''' Retrieves the EnumDescription attribute for a given enumeration constant.
    ''' </summary>
    ''' <param name="enumConstant">The enumeration constant whose description is required.</param>
    ''' <returns>The value of the Description attribute of the given constant or the name of the constant if it has no such attribute.</returns>
    Public Function GetEnumDescription(ByVal enumConstant As [Enum]) As String
        ' A value that is not a single named constant, such as an undefined number or a
        ' combination of flags, has no matching field, so info is Nothing.
        Dim info As Reflection.FieldInfo = enumConstant.GetType().GetField(enumConstant.ToString())
        If Not info Is Nothing Then
            Dim attrs As DescriptionAttribute()
            attrs = DirectCast(info.GetCustomAttributes(GetType(System.ComponentModel.DescriptionAttribute), False), System.ComponentModel.DescriptionAttribute())
            If attrs.Length > 0 Then
                Return attrs(0).Description
            Else
                Return enumConstant.ToString()
            End If
        Else
            ' Values with no matching field get an empty caption rather than their numeric text.
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Retrieves the EnumOrderAttribute attribute for a given enumeration constant.
    ''' </summary>
    ''' <param name="enumConstant">The enumeration constant whose order is required.</param>
    ''' <returns>The value of the Order attribute of the given constant or the constant value if it has no such attribute.</returns>
    Public Function GetEnumOrder(ByVal enumConstant As [Enum]) As Integer
        Dim info As Reflection.FieldInfo = enumConstant.GetType().GetField(enumConstant.ToString())
        If Not info Is Nothing Then
            Dim attrs As EnumOrderAttribute()
            attrs = DirectCast(info.GetCustomAttributes(GetType(EnumOrderAttribute), False), EnumOrderAttribute())
            If attrs.Length > 0 Then
                Return attrs(0).Order
            Else
                ' Without an EnumOrder attribute the underlying number is the sort key.
                ' Convert.ToInt32 throws OverflowException for underlying values outside the Int32
                ' range, such as a UInt32 above Int32.MaxValue.
                Return Convert.ToInt32(enumConstant)
            End If
        Else
            ' Values with no matching field get -1, so they sort before constants with
            ' non-negative orders.
            Return -1
        End If
    End Function

    ''' <summary>
    ''' The attribute to optionally assign to a enumerator value
    ''' </summary>
    <AttributeUsage(AttributeTargets.Field, AllowMultiple:=False)> _
    Public Class EnumOrderAttribute
        Inherits Attribute

        ''' <summary>
        ''' Stays 0 when the attribute is applied without setting Order.
        ''' </summary>
        Public Property Order() As Integer
    End Class
    ''' <summary>
    ''' The first attribute of type T on an enum constant, or Nothing when it has none.
    ''' </summary>
    Public Function GetFirstAttribute(Of T As Attribute)(ByVal enumConstant As [Enum]) As T
        Dim field As Reflection.FieldInfo = enumConstant.GetType().GetField(enumConstant.ToString())
        If field Is Nothing Then Return Nothing
        Dim attributes As Object() = field.GetCustomAttributes(GetType(T), False)
        If attributes.Length > 0 Then Return DirectCast(attributes(0), T)
        Return Nothing
    End Function

    ' Short form for EnumFunctions.GetFirstAttribute(Enum)
    Public Function FirstAttribute(Of T As Attribute)(ByVal value As [Enum]) As T
        Return GetFirstAttribute(Of T)(value)
    End Function

    ''' <summary>
    ''' Retrieves the EnumDescription attribute for a given enumeration constant.
    ''' </summary>
    ''' <param name="value">The enumeration constant whose description is required.</param>
    ''' <returns>The value of the Description attribute of the given constant or the name of the constant if it has no such attribute.</returns>
    Public Function EnumDescription(ByVal value As [Enum]) As String
        Return GetEnumDescription(value)
    End Function

End Module

''' <summary>
''' Class used to to populate ComboBoxes with enum values and their descriptions.
''' </summary>
Public Class EnumComboItem
    Implements IComparable(Of EnumComboItem)

    ''' <summary>
    ''' Gets the enum value's Description attribute.
    ''' </summary>
    Public ReadOnly Property Caption() As String = ""

    ''' <summary>
    ''' Gets the value of the selected enum constant.
    ''' </summary>
    Public ReadOnly Property EnumValue() As [Enum]
    ''' <summary>
    ''' Sort order value from Order attribute or the enum value if attribute not assigned.
    ''' </summary>
    Public ReadOnly Property SortOrder As Integer
    ''' <summary>
    ''' Constructs a new instance of EnumComboItem.
    ''' </summary>
    ''' <param name="newType">The enumeration value that this instance describes.</param>
    Public Sub New(ByVal newType As [Enum])
        EnumValue = newType
        _Caption = GetEnumDescription(EnumValue)
        SortOrder = GetEnumOrder(EnumValue)
    End Sub

    ''' <summary>
    ''' Returns the enumeration value's Description attribute as the text for display.
    ''' </summary>
    ''' <returns>The Description attribute.</returns>
    Public Overrides Function ToString() As String
        Return CStr(_Caption)
    End Function
    ''' <summary>
    ''' Compares SortOrder only, so items from different enum types compare by number alone and
    ''' equal orders tie. A Nothing argument throws NullReferenceException.
    ''' </summary>
    Public Function CompareTo(other As EnumComboItem) As Integer Implements IComparable(Of EnumComboItem).CompareTo
        If other.SortOrder < SortOrder Then
            Return 1
        Else
            If other.SortOrder > SortOrder Then
                Return -1
            Else
                Return 0
            End If
        End If
    End Function
End Class
