Imports System.Collections.Concurrent

Namespace GaldeLio.Common6
    Partial Public Class Metrics
        Partial Public Class ObjectWatcher
            ''' <summary>
            ''' Each key is "counterName.key", and the counts belong to this watcher alone. A count
            ''' is never reset, so it only grows.
            ''' </summary>
            Private ReadOnly _Counters As New ConcurrentDictionary(Of String, Long)

            ''' <summary>Counts one more use of key under the counter (e.g. "RESTCount", "GetStatus").</summary>
            Public Sub IncrementCounterValue(counterName As String, key As String)
                ' AddOrUpdate stores 1 for a new key and adds one to an existing key, returning
                ' the new count. The third call with "RESTCount" and "GetStatus" logs GetStatus=3.
                Dim value = _Counters.AddOrUpdate($"{counterName}.{key}", 1, Function(k, v) v + 1)
                Append($"Metrics {_OwnerName}.{counterName} {key}={value}", DebugMode.Trace)
            End Sub
        End Class
    End Class
End Namespace
