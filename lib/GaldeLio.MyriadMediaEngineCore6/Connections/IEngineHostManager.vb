Imports GaldeLio.Common6
Imports GaldeLio.MyriadMediaEngineCore6.PlayHistory

Namespace GaldeLio.MyriadMediaEngineCore6.Connections.EngineHost.SignalR
    ''' <summary>The engine host hub's own methods: the fallback list and the play logs.</summary>
    Public Interface IEngineHostManager
        Function SetFallbackMediaList(mediaList As MediaList) As BooleanResult
        Function ClearFallbackMediaList() As VoidResult
        Function GetFallbackMediaList() As ObjectResult(Of MediaList)
        Function GetFallbackListRunningState() As BooleanResult
        Function StopAndClearFallbackList() As VoidResult
        Function GetPlayLogs(clearPlayLogCache As Boolean) As ObjectResult(Of List(Of PlayLogItem))
    End Interface

    ''' <summary>What the engine host hub calls on its clients.</summary>
    Public Interface IEngineHostManagerCallback
        Sub PlayLogsAvailable(count As Integer)
        Sub FallbackMediaListRunningChanged(isRunning As Boolean)
    End Interface
End Namespace
