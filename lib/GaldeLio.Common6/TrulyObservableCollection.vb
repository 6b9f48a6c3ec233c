Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel

Namespace GaldeLio.Common6
    ''' <summary>
    ''' An ObservableCollection that also reports a change of any item's properties, as a Replace of
    ''' that item, so lists bound to it show edits made to the items.
    ''' </summary>
    Public Class TrulyObservableCollection(Of T As INotifyPropertyChanged)
        Inherits ObservableCollection(Of T)

        Public Sub New()
        End Sub

        Public Sub New(items As IEnumerable(Of T))
            MyBase.New(items)
            ' The base constructor fills the list without calling InsertItem, so each starting
            ' item is subscribed here.
            For Each item As T In Me
                AddHandler item.PropertyChanged, AddressOf Item_PropertyChanged
            Next
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As T)
            MyBase.InsertItem(index, item)
            ' Every insertion subscribes, so an item held twice gets two handlers and each change
            ' to it raises two Replace events.
            AddHandler item.PropertyChanged, AddressOf Item_PropertyChanged
        End Sub

        Protected Overrides Sub SetItem(index As Integer, item As T)
            ' The outgoing item is unsubscribed before it is replaced, so it stops raising changes
            ' for this collection.
            RemoveHandler Me(index).PropertyChanged, AddressOf Item_PropertyChanged
            MyBase.SetItem(index, item)
            AddHandler item.PropertyChanged, AddressOf Item_PropertyChanged
        End Sub

        Protected Overrides Sub RemoveItem(index As Integer)
            RemoveHandler Me(index).PropertyChanged, AddressOf Item_PropertyChanged
            MyBase.RemoveItem(index)
        End Sub

        Protected Overrides Sub ClearItems()
            ' Handlers are removed while the items are still there to enumerate; the base clear
            ' then drops the items.
            For Each item As T In Me
                RemoveHandler item.PropertyChanged, AddressOf Item_PropertyChanged
            Next
            MyBase.ClearItems()
        End Sub

        Private Sub Item_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            ' IndexOf gives the item's first position; an item the collection no longer holds
            ' gives -1 and raises no event.
            Dim index As Integer = IndexOf(DirectCast(sender, T))
            ' Replace with the same object as both old and new item makes bound lists refresh that
            ' row.
            If index >= 0 Then OnCollectionChanged(New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Replace, sender, sender, index))
        End Sub
    End Class
End Namespace
