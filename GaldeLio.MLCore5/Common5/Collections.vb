Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Runtime.CompilerServices

Namespace Global.GaldeLio.Common5

    ''' <summary>
    ''' An ObservableCollection that also reports a change when a property of one of its items
    ''' changes (as a Replace of that item).
    ''' </summary>
    Public Class TrulyObservableCollection(Of T As INotifyPropertyChanged)
        Inherits ObservableCollection(Of T)

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' The base constructor copies the items straight into its list without calling InsertItem,
        ''' so this loop is the only place those items get subscribed.
        ''' </summary>
        Public Sub New(items As IEnumerable(Of T))
            MyBase.New(items)
            For Each entry In Me
                AddHandler entry.PropertyChanged, AddressOf Item_PropertyChanged
            Next
        End Sub

        ''' <summary>
        ''' The base raises its Add notification first; the item is then subscribed so that later
        ''' property changes turn into Replace events.
        ''' </summary>
        Protected Overrides Sub InsertItem(index As Integer, item As T)
            MyBase.InsertItem(index, item)
            If item IsNot Nothing Then AddHandler item.PropertyChanged, AddressOf Item_PropertyChanged
        End Sub

        ''' <summary>
        ''' The old item is read and unsubscribed before the base overwrites the slot, so changes to
        ''' the item that was replaced are no longer reported.
        ''' </summary>
        Protected Overrides Sub SetItem(index As Integer, item As T)
            Dim old = Me(index)
            If old IsNot Nothing Then RemoveHandler old.PropertyChanged, AddressOf Item_PropertyChanged
            MyBase.SetItem(index, item)
            If item IsNot Nothing Then AddHandler item.PropertyChanged, AddressOf Item_PropertyChanged
        End Sub

        ''' <summary>
        ''' The item must be read before MyBase.RemoveItem takes it out, or its handler could not be
        ''' detached.
        ''' </summary>
        Protected Overrides Sub RemoveItem(index As Integer)
            Dim old = Me(index)
            If old IsNot Nothing Then RemoveHandler old.PropertyChanged, AddressOf Item_PropertyChanged
            MyBase.RemoveItem(index)
        End Sub

        ''' <summary>
        ''' Every handler is detached first, because the base raises a Reset that names no items.
        ''' </summary>
        Protected Overrides Sub ClearItems()
            For Each entry In Me
                If entry IsNot Nothing Then RemoveHandler entry.PropertyChanged, AddressOf Item_PropertyChanged
            Next
            MyBase.ClearItems()
        End Sub

        ''' <summary>
        ''' IndexOf finds the first match, so an item held twice always reports the first index.
        ''' Being subscribed once per insert, such an item raises one Replace for each copy.
        ''' </summary>
        Private Sub Item_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            Dim index = IndexOf(DirectCast(sender, T))
            ' This returns when the sender is no longer in the collection.
            If index < 0 Then Return
            ' The same object is passed as both the new and the old item, so listeners see a
            ' Replace in place rather than a change of content.
            OnCollectionChanged(New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Replace, sender, sender, index))
        End Sub
    End Class

    Public Module CollectionExtensions
        ''' <summary>
        ''' Adds every item to the end of the collection.
        ''' </summary>
        <Extension>
        Public Sub AddRange(Of T)(collection As ObservableCollection(Of T), items As IEnumerable(Of T))
            If items Is Nothing Then Return
            ' ToList takes a snapshot first, so adding a collection to itself ends after the
            ' original items. Each Add raises its own CollectionChanged.
            For Each item In items.ToList
                collection.Add(item)
            Next
        End Sub
    End Module

    ''' <summary>
    ''' Progress of the current action: setting a property raises its event.
    ''' </summary>
    Public Class ProgressClass

        Public Class ProgressChangedEventArgs
            Inherits EventArgs
            Public ReadOnly Property OldValue As Double
            Public ReadOnly Property NewValue As Double
            Public Sub New(oldValue As Double, newValue As Double)
                Me.OldValue = oldValue
                Me.NewValue = newValue
            End Sub
        End Class

        Public Event CurrentProgressChangedEvent(sender As ProgressClass, e As ProgressChangedEventArgs)
        Public Event CurrentActionCaptionChangedEvent(sender As ProgressClass, e As String)

        ''' <summary>
        ''' The caption starts as "", so setting "" again raises no event.
        ''' </summary>
        Private _CurrentActionCaption As String = ""
        Private _CurrentActionProgress As Double

        Public Property CurrentActionCaption As String
            Get
                Return _CurrentActionCaption
            End Get
            Set(value As String)
                If value = _CurrentActionCaption Then Return
                _CurrentActionCaption = value
                RaiseEvent CurrentActionCaptionChangedEvent(Me, value)
            End Set
        End Property

        ''' <summary>
        ''' Percent done, 0 to 100.
        ''' </summary>
        Public Property CurrentActionProgress As Double
            Get
                Return _CurrentActionProgress
            End Get
            Set(value As Double)
                ' The value is clamped before the equality test. Setting 150 stores 100, a later
                ' 150 then raises nothing, and NaN becomes 0 because Double.CompareTo orders NaN
                ' below every number.
                value = ToRange(value, 0.0, 100.0)
                If value = _CurrentActionProgress Then Return
                Dim old = _CurrentActionProgress
                _CurrentActionProgress = value
                RaiseEvent CurrentProgressChangedEvent(Me, New ProgressChangedEventArgs(old, value))
            End Set
        End Property
    End Class

End Namespace

Namespace Global.GaldeLio.ViewModel

    ''' <summary>
    ''' Base of the view models: raises PropertyChanged.
    ''' </summary>
    Public MustInherit Class ViewModelBase
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Overridable Sub OnPropertyChanged(<CallerMemberName> Optional propertyName As String = Nothing)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

        ''' <summary>
        ''' CallerMemberName is filled where NotifyPropertyChanged is called, so a call with no
        ''' argument from a property names that property. It then passes the name on explicitly.
        ''' </summary>
        Public Sub NotifyPropertyChanged(<CallerMemberName> Optional propertyName As String = Nothing)
            OnPropertyChanged(propertyName)
        End Sub
    End Class

End Namespace
