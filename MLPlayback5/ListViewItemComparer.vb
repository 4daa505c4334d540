' Sorts WinForms ListView rows by the text of one column, ascending or descending. The column
' index and direction are fixed when the comparer is built.
Imports System
Imports System.Collections
Imports System.Windows.Forms

Public Class ListViewItemComparer
    Implements IComparer

    Private mColumnIndex As Integer
    Private mbSortAscending As Boolean

    ''' <summary>
    ''' This constructor leaves mbSortAscending False, so it sorts column 0 in descending order.
    ''' </summary>
    Public Sub New()
        mColumnIndex = 0
    End Sub
    Public Sub New(ByVal columnIndex As Integer, ByVal ascending As Boolean)
        mColumnIndex = columnIndex
        mbSortAscending = ascending
    End Sub

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Dim item1 As ListViewItem = CType(x, ListViewItem)
        Dim item2 As ListViewItem = CType(y, ListViewItem)

        If mbSortAscending Then
            ' Cells are compared as text, so "10" sorts before "9".
            Return String.Compare(item1.SubItems(mColumnIndex).Text, item2.SubItems(mColumnIndex).Text)
        Else
            ' Swapping the two arguments reverses the order for a descending sort.
            Return String.Compare(item2.SubItems(mColumnIndex).Text, item1.SubItems(mColumnIndex).Text)
        End If
    End Function
End Class
