Namespace GaldeLio.Common6
    Partial Public Class Metrics
        ''' <summary>
        ''' Tracks the events of one view tile, and counts what the tile does (counter and key). While
        ''' its timer is enabled the counts are sent as an event every hour when AutoSendCountersOnTimer
        ''' is set, then start again.
        ''' </summary>
        Public Class ViewWatcher
            Inherits ObjectWatcher

            Private ReadOnly _Counters As New Dictionary(Of String, Integer)
            Private WithEvents _Timer As New System.Timers.Timer(TimeSpan.FromHours(1).TotalMilliseconds) With {.AutoReset = True}

            Sub New(view As Object)
                MyBase.New(view)
            End Sub

            Public Property AutoSendCountersOnTimer As Boolean

            Public Property TimerEnabled As Boolean
                Get
                    Return _Timer.Enabled
                End Get
                Set(value As Boolean)
                    _Timer.Enabled = value
                End Set
            End Property

            Public Sub IncrementCounterValue(counterName As String, key As String)
                SyncLock _Counters
                    Dim name = $"{counterName}.{key}"
                    Dim count As Integer
                    _Counters.TryGetValue(name, count)
                    _Counters(name) = count + 1
                End SyncLock
            End Sub

            Private Sub _Timer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles _Timer.Elapsed
                If Not AutoSendCountersOnTimer Then Return
                Dim counts As Dictionary(Of String, Double)
                SyncLock _Counters
                    If _Counters.Count = 0 Then Return
                    counts = _Counters.ToDictionary(Function(c) c.Key, Function(c) CDbl(c.Value))
                    _Counters.Clear()
                End SyncLock
                TrackEvent("Counters", Nothing, counts)
            End Sub
        End Class
    End Class
End Namespace
