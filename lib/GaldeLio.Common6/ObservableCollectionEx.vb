Imports System.Collections.ObjectModel
Imports System.Runtime.CompilerServices

Namespace GaldeLio.Common6
    ''' <summary>Helpers for observable collections.</summary>
    Public Module ObservableCollectionEx
        ''' <summary>Adds the items at the end, in order.</summary>
        <Extension>
        Public Sub AddRange(Of T)(collection As ObservableCollection(Of T), items As IEnumerable(Of T))
            If items Is Nothing Then Return
            For Each item In items
                collection.Add(item)
            Next
        End Sub
    End Module
End Namespace
