' Reads per-constant metadata from enum fields by reflection, namely a Description caption and an
' optional EnumOrder sort key, and wraps enum values as combo items that display that caption and
' sort by that key. Each lookup finds the field whose name equals the constant's ToString text. A
' value that is not a single named constant, such as combined flags or an undefined number,
' therefore has no field and falls back to a default.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices

Public Module EnumFunctions

	<AttributeUsage(AttributeTargets.Field, AllowMultiple:=False)>
	Public Class EnumOrderAttribute
		Inherits Attribute
		Public Property Order As Integer
	End Class

	<Extension>
	Public Function GetFirstAttribute(Of T As Attribute)(enumConstant As [Enum]) As T
		Dim fi As Reflection.FieldInfo = enumConstant.GetType().GetField(enumConstant.ToString())
		If (fi Is Nothing) Then Return Nothing
		Dim att As Type = GetType(T)
		Dim attributes = DirectCast(fi.GetCustomAttributes(GetType(T), False), T())
		If (attributes.Length > 0) Then
			Return attributes(0)
		Else
			Return Nothing
		End If
	End Function

	<Extension>
	Public Function GetEnumDescription(enumConstant As [Enum]) As String
		Dim fi As Reflection.FieldInfo = enumConstant.GetType().GetField(enumConstant.ToString())
		' An unmatched value gives an empty caption, while a named constant without a Description
		' falls back to its own name.
		If (fi Is Nothing) Then Return ""
		Dim attributes = DirectCast(fi.GetCustomAttributes(GetType(System.ComponentModel.DescriptionAttribute), False), System.ComponentModel.DescriptionAttribute())
		If (attributes.Length > 0) Then
			Return attributes(0).Description
		Else
			Return enumConstant.ToString()
		End If
	End Function

	<Extension>
	Public Function GetEnumOrder(enumConstant As [Enum]) As Integer
		Dim fi As Reflection.FieldInfo = enumConstant.GetType().GetField(enumConstant.ToString())
		' An unmatched value sorts as -1, which puts it ahead of every non-negative order.
		If (fi Is Nothing) Then Return -1
		Dim attributes = DirectCast(fi.GetCustomAttributes(GetType(EnumOrderAttribute), False), EnumOrderAttribute())
		If (attributes.Length > 0) Then
			Return attributes(0).Order
		Else
			' Without EnumOrder, the underlying number becomes the order, so a constant defined as
			' 5 sorts as 5.
			Return Convert.ToInt32(enumConstant)
		End If
	End Function

	Public Function EnumDescription(value As [Enum]) As String
		Return GetEnumDescription(value)
	End Function

	Public Function FirstAttribute(Of T As Attribute)(value As [Enum]) As T
		Return GetFirstAttribute(Of T)(value)
	End Function

End Module

Public Class EnumComboItem
	Implements IComparable(Of EnumComboItem)
	Public ReadOnly Property Caption As String = ""
	Private ReadOnly _EnumValue As [Enum]
	Public ReadOnly Property EnumValue() As [Enum]
		Get
			Return _EnumValue
		End Get
	End Property
	Public ReadOnly Property SortOrder As Integer

	Public Overrides Function ToString() As String
		Return Caption
	End Function

	Public Sub New(newType As [Enum])
		_EnumValue = newType
		Caption = _EnumValue.GetEnumDescription
		SortOrder = _EnumValue.GetEnumOrder
	End Sub


	''' <summary>
	''' Compares by SortOrder alone, so items with equal keys compare as 0 and List sorting, being
	''' unstable, keeps no fixed relative position for them.
	''' </summary>
	Public Function CompareTo(other As EnumComboItem) As Integer Implements IComparable(Of EnumComboItem).CompareTo
		If other.SortOrder < SortOrder Then Return 1
		If other.SortOrder > SortOrder Then Return -1
		Return 0
	End Function
End Class
