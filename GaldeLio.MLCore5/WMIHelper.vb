' Tracks every disposable object produced while running WMI queries and disposes them all
' together. Search reuses one searcher and registers each result collection, and
' EnumerateCollection registers the collection, its enumerator and each object it yields. Callers
' dispose the helper after enumerating and should not use returned objects afterwards.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Management

Public Class WMIHelper
    Implements IDisposable

    Private _items As New List(Of IDisposable)
    Private _searcher As ManagementObjectSearcher

    Public Function Add(Of T As IDisposable)(disposable As T) As T
        _items.Add(disposable)
        Return disposable
    End Function

    Public Function Search(query As String) As IEnumerable(Of ManagementBaseObject)
        ' Created once and reused for every query; only its Query changes.
        If _searcher Is Nothing Then
            _searcher = Add(New ManagementObjectSearcher())
        End If
        _searcher.Query = New ObjectQuery(query)
        ' Get runs the query here, but the enumerator and items are registered only as the caller
        ' iterates.
        Return EnumerateCollection(Add(_searcher.Get()))
    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' dispose in the reverse order.
                ' unregister objects may depend on resources created by previously
                ' registered objects.
                For Each obj In Enumerable.Reverse(_items)
                    ' A failure disposing one object is swallowed so the remaining objects are
                    ' still disposed.
                    Try
                        Dim wmiObj = TryCast(obj, ManagementBaseObject)
                        If wmiObj IsNot Nothing Then
                            wmiObj.Dispose()
                        Else
                            obj.Dispose()
                        End If
                    Catch ex As Exception
                        'do nothing
                    End Try
                Next
            End If
        End If
        ' Set even when disposing is False, so any later call does nothing.
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
    End Sub
#End Region

    Public Iterator Function EnumerateCollection(collection As ManagementObjectCollection) As IEnumerable(Of ManagementBaseObject)
        Add(collection)
        Dim enumerator = Add(collection.GetEnumerator())
        While enumerator.MoveNext()
            Yield Add(enumerator.Current)
        End While
    End Function
End Class
