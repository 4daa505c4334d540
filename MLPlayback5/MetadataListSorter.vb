' Orders ListView rows by parsing one column's text as a date and comparing the results. The
' column index defaults to 1 or is chosen through the constructor.
Imports System.Collections
Imports System.Windows.Forms

''' -----------------------------------------------------------------------------
''' <summary>
''' A class used by the custom list view to sort curEvents objects.
''' </summary>
''' -----------------------------------------------------------------------------
Public Class MetadataListSorter
    Implements IComparer
    ''' <summary>
    ''' Index into SubItems; index 0 is the item's own text.
    ''' </summary>
    Private _ColIndex As Integer = 1

    Public Sub New()
    End Sub

    Public Sub New(ByVal sortColumnIndex As Integer)
        _ColIndex = sortColumnIndex
    End Sub

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        ' CDate throws if either cell's text cannot be read as a date, and SubItems throws if a
        ' row has too few columns.
        Return Date.Compare(CDate(CType(x, ListViewItem).SubItems(_ColIndex).Text), CDate(CType(y, ListViewItem).SubItems(_ColIndex).Text))
    End Function
End Class
