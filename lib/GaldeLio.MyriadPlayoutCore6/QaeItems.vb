Imports System.Collections.Specialized
Imports Newtonsoft.Json

Namespace GaldeLio.MyriadPlayoutCore6
    ''' <summary>
    ''' The items of a station's audio engine, first the one playing on the main chain. The engine's
    ''' own list tells of every change (ListChanged) and passes on its items' state changes; a copy
    ''' made for sending does neither.
    ''' </summary>
    Public Class QaeItems
        Public Event ListChanged(sender As QaeItems, e As NotifyCollectionChangedEventArgs)
        Public Event QaeItemStateChangeEvent(sender As QaeBaseItem, e As QaeBaseItem.StateChangeEventArgs)

        Private ReadOnly _Items As New List(Of QaeBaseItem)
        Private ReadOnly _IsEngineList As Boolean

        Public Sub New()
            _IsEngineList = True
        End Sub

        ''' <summary>Also how a copy sent as JSON (the REST API, the hub) is read back, from its QaeItems.</summary>
        <JsonConstructor>
        Public Sub New(qaeItems As IEnumerable(Of QaeBaseItem), Optional isEngineList As Boolean = False)
            _IsEngineList = isEngineList
            If qaeItems IsNot Nothing Then _Items.AddRange(qaeItems)
            If isEngineList Then
                For Each item In _Items
                    AddHandler item.StateChangeEvent, AddressOf Item_StateChangeEvent
                Next
            End If
        End Sub

        ''' <summary>A copy of the items, in their order.</summary>
        Public ReadOnly Property QaeItems As List(Of QaeBaseItem)
            Get
                Return GetAllItems()
            End Get
        End Property

        Public ReadOnly Property ItemsCount As Integer
            Get
                SyncLock _Items
                    Return _Items.Count
                End SyncLock
            End Get
        End Property

        ''' <summary>The item at index, or Nothing when there is none.</summary>
        Public Function GetItem(index As Integer) As QaeBaseItem
            SyncLock _Items
                Return If(index >= 0 AndAlso index < _Items.Count, _Items(index), Nothing)
            End SyncLock
        End Function

        Public Function GetAllItems() As List(Of QaeBaseItem)
            SyncLock _Items
                Return _Items.ToList()
            End SyncLock
        End Function

        Friend Sub Insert(index As Integer, item As QaeBaseItem)
            SyncLock _Items
                index = Math.Min(Math.Max(index, 0), _Items.Count)
                _Items.Insert(index, item)
            End SyncLock
            If _IsEngineList Then AddHandler item.StateChangeEvent, AddressOf Item_StateChangeEvent
            RaiseEvent ListChanged(Me, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Add, item, index))
        End Sub

        Friend Sub Add(item As QaeBaseItem)
            Insert(Integer.MaxValue, item)
        End Sub

        Friend Function Remove(item As QaeBaseItem) As Boolean
            Dim index As Integer
            SyncLock _Items
                index = _Items.IndexOf(item)
                If index < 0 Then Return False
                _Items.RemoveAt(index)
            End SyncLock
            If _IsEngineList Then RemoveHandler item.StateChangeEvent, AddressOf Item_StateChangeEvent
            RaiseEvent ListChanged(Me, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Remove, item, index))
            Return True
        End Function

        Friend Sub Clear()
            For Each item In GetAllItems()
                Remove(item)
            Next
        End Sub

        Private Sub Item_StateChangeEvent(sender As QaeBaseItem, e As QaeBaseItem.StateChangeEventArgs)
            RaiseEvent QaeItemStateChangeEvent(sender, e)
        End Sub
    End Class
End Namespace
