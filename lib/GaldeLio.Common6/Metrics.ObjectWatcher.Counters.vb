Namespace GaldeLio.Common6
    Partial Public Class Metrics
        Partial Public Class ObjectWatcher
            Protected ReadOnly _Counters As New Dictionary(Of String, Integer)

            ''' <summary>Counts what the owner does, by counter and key (e.g. "RESTCount", "PlayPlayer").</summary>
            Public Sub IncrementCounterValue(counterName As String, key As String)
                SyncLock _Counters
                    Dim name = $"{counterName}.{key}"
                    Dim count As Integer
                    _Counters.TryGetValue(name, count)
                    _Counters(name) = count + 1
                End SyncLock
            End Sub
        End Class
    End Class
End Namespace
