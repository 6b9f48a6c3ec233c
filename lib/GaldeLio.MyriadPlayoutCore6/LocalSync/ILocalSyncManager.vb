Imports GaldeLio.Common6

Namespace GaldeLio.MyriadPlayoutCore6.LocalSync
    ''' <summary>
    ''' What the local media sync program offers to other programs over SignalR (hub
    ''' "LocalSyncManager" on port 9180).
    ''' </summary>
    Public Interface ILocalSyncManager
        Function EnableSyncing() As Task(Of BooleanResult)
        Function DisableSyncing() As Task(Of BooleanResult)
        Function ReloadSettings() As Task(Of BooleanResult)
        Function SyncMediaItemNow(mediaId As Integer) As Task(Of BooleanResult)
        Function InvalidateLocalMediaCacheItem(mediaId As Integer) As Task(Of BooleanResult)
    End Interface
End Namespace
