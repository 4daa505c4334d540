Public Class SyncList
    ''' <summary>
    ''' All possible descriptors for an element during syncing.
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum SyncFlag
        AlreadyThere = 0
        NeedsAdding = 1
        NeedsRemoving = 2
    End Enum

    ''' <summary>
    ''' Container for a synced item that may need to be removed or added to the current list.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class SyncItem
        Implements IEquatable(Of SyncItem)
        Public Property Flag As SyncFlag        'Comments about the operation status of the Passed Data item
        Public Property Item As Integer         'Passes the data item, as an integer
        Public Sub New(ByVal ItemFlag As SyncFlag, ByRef Value As Integer)
            Flag = ItemFlag
            Item = Value
        End Sub

        Public Overloads Function Equals(ByVal other As SyncItem) As Boolean Implements IEquatable(Of SyncItem).Equals
            If other Is Nothing Then Return False
            Return (Me.Flag = other.Flag) AndAlso (Me.Item = other.Item)
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' Equal items always give equal hashes. Collisions such as flag 1 with item 2 and flag
            ' 2 with item 1, both 3, only slow Distinct down.
            Return Me.Flag.GetHashCode Or Me.Item.GetHashCode
        End Function
    End Class

    ''' <summary>
    ''' Given two lists, sets up a list to help in syncing the two lists
    ''' </summary>
    ''' <param name="CurrentList">The older List</param>
    ''' <param name="NewList">The List to Sync</param>
    ''' <returns>A List of sync items</returns>
    ''' <remarks>CurrentList and NewList must be sorted and NOT contain the value -1 used as a flag for "null".</remarks>
    Public Shared Function Sync(ByRef CurrentList As List(Of Integer), ByRef NewList As List(Of Integer)) As List(Of SyncItem)
        Dim ResultList As New List(Of SyncItem)
        ' A null list returns an empty result rather than being treated as an empty list.
        If CurrentList Is Nothing Or NewList Is Nothing Then Return ResultList        'Make sure there are not erroneous null lists

        If CurrentList.Count = 0 AndAlso NewList.Count = 0 Then Return ResultList     'Make sure both lists aren't already empty..no point in doing work then.

        'Handle special cases considering when one list is empty
        If CurrentList.Count <> 0 AndAlso NewList.Count = 0 Then
            ' These early returns skip Distinct, so any duplicate values stay in the result.
            ResultList.AddRange(From i In CurrentList Select New SyncItem(SyncFlag.NeedsRemoving, i))
            Return ResultList
        End If
        If NewList.Count <> 0 AndAlso CurrentList.Count = 0 Then
            ResultList.AddRange(From i In NewList Select New SyncItem(SyncFlag.NeedsAdding, i))
            Return ResultList
        End If

        'Standard situations where both lists have at least 1 item
        Dim Found As Boolean

        'Firstly, look to see which of the old ones exist or need to be removed
        For Each i In CurrentList
            Found = False
            For Each j In NewList
                If j = i Then
                    Found = True
                    Exit For
                End If
            Next
            If Found Then
                ResultList.Add(New SyncItem(SyncFlag.AlreadyThere, i))
            Else
                ResultList.Add(New SyncItem(SyncFlag.NeedsRemoving, i))
            End If
        Next

        ' Values found in both lists were already added as AlreadyThere above, so this pass only
        ' adds NeedsAdding.
        For Each j In NewList
            Found = False
            For Each i In CurrentList
                If j = i Then
                    Found = True
                    Exit For
                End If
            Next
            If Not Found Then ResultList.Add(New SyncItem(SyncFlag.NeedsAdding, j))
        Next

        ' Distinct uses SyncItem's IEquatable Equals, so entries with the same flag and value
        ' collapse. For example, CurrentList {3, 3} and NewList {3} give one AlreadyThere 3.
        Return ResultList.Distinct.ToList       'remove duplicates
    End Function

End Class

<Runtime.Serialization.DataContract()>
Public Class GenericEventArgs(Of T)
    Inherits System.EventArgs

    <Runtime.Serialization.DataMember()> Public Data As T

    Public Sub New(ByRef objData As T)
        Data = objData
    End Sub
End Class
