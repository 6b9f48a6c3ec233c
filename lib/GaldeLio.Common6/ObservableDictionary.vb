Imports System.Collections.Specialized
Imports System.ComponentModel

Namespace GaldeLio.Common6
    ''' <summary>A dictionary that tells its followers (views bound to it) when its entries change.</summary>
    Public Class ObservableDictionary(Of TKey, TValue)
        Implements IDictionary(Of TKey, TValue), INotifyCollectionChanged, INotifyPropertyChanged

        ''' <summary>
        ''' Every member reads and writes this dictionary. Members that change it call OnChanged
        ''' afterwards, and reads raise no event.
        ''' </summary>
        Private ReadOnly _Items As New Dictionary(Of TKey, TValue)

        Public Event CollectionChanged As NotifyCollectionChangedEventHandler Implements INotifyCollectionChanged.CollectionChanged
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' A change raises three events in turn: Count, then "Item[]" (the name WPF bindings use
        ''' for indexer changes), then a Reset. Reset carries no item or index, so listeners must
        ''' re-read the whole dictionary.
        ''' </summary>
        Private Sub OnChanged()
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Count)))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Item[]"))
            RaiseEvent CollectionChanged(Me, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset))
        End Sub

        Default Public Property Item(key As TKey) As TValue Implements IDictionary(Of TKey, TValue).Item
            Get
                ' A missing key throws KeyNotFoundException, as Dictionary does.
                Return _Items(key)
            End Get
            Set(value As TValue)
                ' Setting adds or replaces the entry. The events are raised even when the new
                ' value equals the old one.
                _Items(key) = value
                OnChanged()
            End Set
        End Property

        ''' <summary>
        ''' Keys and Values are live views of the backing dictionary. They reflect later changes,
        ''' and enumerating one while the dictionary changes throws.
        ''' </summary>
        Public ReadOnly Property Keys As ICollection(Of TKey) Implements IDictionary(Of TKey, TValue).Keys
            Get
                Return _Items.Keys
            End Get
        End Property

        Public ReadOnly Property Values As ICollection(Of TValue) Implements IDictionary(Of TKey, TValue).Values
            Get
                Return _Items.Values
            End Get
        End Property

        Public ReadOnly Property Count As Integer Implements ICollection(Of KeyValuePair(Of TKey, TValue)).Count
            Get
                Return _Items.Count
            End Get
        End Property

        ''' <summary>
        ''' Always False, so callers may use Add, Remove and Clear.
        ''' </summary>
        Public ReadOnly Property IsReadOnly As Boolean = False Implements ICollection(Of KeyValuePair(Of TKey, TValue)).IsReadOnly

        Public Sub Add(key As TKey, value As TValue) Implements IDictionary(Of TKey, TValue).Add
            ' A duplicate key throws ArgumentException before OnChanged, so a failed add raises no
            ' event.
            _Items.Add(key, value)
            OnChanged()
        End Sub

        Public Sub Add(item As KeyValuePair(Of TKey, TValue)) Implements ICollection(Of KeyValuePair(Of TKey, TValue)).Add
            ' This goes through the keyed Add, so it raises the same events and throws the same
            ' error on a duplicate key.
            Add(item.Key, item.Value)
        End Sub

        Public Sub Clear() Implements ICollection(Of KeyValuePair(Of TKey, TValue)).Clear
            ' Events are raised even when the dictionary was already empty.
            _Items.Clear()
            OnChanged()
        End Sub

        Public Function Remove(key As TKey) As Boolean Implements IDictionary(Of TKey, TValue).Remove
            ' Events are raised only when a key was actually removed.
            If Not _Items.Remove(key) Then Return False
            OnChanged()
            Return True
        End Function

        Public Function Remove(item As KeyValuePair(Of TKey, TValue)) As Boolean Implements ICollection(Of KeyValuePair(Of TKey, TValue)).Remove
            ' A pair is removed only when both the key and the value match, with the value
            ' compared by its default equality.
            If Not DirectCast(_Items, ICollection(Of KeyValuePair(Of TKey, TValue))).Remove(item) Then Return False
            OnChanged()
            Return True
        End Function

        Public Function ContainsKey(key As TKey) As Boolean Implements IDictionary(Of TKey, TValue).ContainsKey
            Return _Items.ContainsKey(key)
        End Function

        Public Function Contains(item As KeyValuePair(Of TKey, TValue)) As Boolean Implements ICollection(Of KeyValuePair(Of TKey, TValue)).Contains
            Return DirectCast(_Items, ICollection(Of KeyValuePair(Of TKey, TValue))).Contains(item)
        End Function

        Public Function TryGetValue(key As TKey, ByRef value As TValue) As Boolean Implements IDictionary(Of TKey, TValue).TryGetValue
            Return _Items.TryGetValue(key, value)
        End Function

        Public Sub CopyTo(array() As KeyValuePair(Of TKey, TValue), arrayIndex As Integer) Implements ICollection(Of KeyValuePair(Of TKey, TValue)).CopyTo
            DirectCast(_Items, ICollection(Of KeyValuePair(Of TKey, TValue))).CopyTo(array, arrayIndex)
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of KeyValuePair(Of TKey, TValue)) Implements IEnumerable(Of KeyValuePair(Of TKey, TValue)).GetEnumerator
            ' Changing the dictionary while this enumerator is in use makes it throw
            ' InvalidOperationException.
            Return _Items.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            ' The non-generic enumerator walks the same entries in the same order.
            Return _Items.GetEnumerator()
        End Function
    End Class
End Namespace
