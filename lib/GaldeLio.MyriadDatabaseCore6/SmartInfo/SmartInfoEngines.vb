Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadDatabaseCore6.SmartInfo
    ''' <summary>The database's SmartInfo settings (the information shown about the items that play).</summary>
    Public Class SmartInfoSettings
    End Class

    ''' <summary>The program's SmartInfo engines, one per engine index (a SmartInfo tile names its index).</summary>
    Public Class SmartInfoEngines
        Public ReadOnly Property Engines As New Dictionary(Of Integer, SmartInfoEngine)
        Public ReadOnly Property Database As MyriadDatabase
        Public ReadOnly Property Settings As SmartInfoSettings
        Public ReadOnly Property DownloadItemInformation As Boolean

        Public Sub New(database As MyriadDatabase, settings As SmartInfoSettings, downloadItemInformation As Boolean)
            Me.Database = database
            Me.Settings = settings
            Me.DownloadItemInformation = downloadItemInformation
        End Sub

        ''' <summary>The engine with this index, made for the station the first time it is asked for.</summary>
        Public Function GetEngine(engineIndex As Integer, stationId As Integer, silentMode As Boolean) As SmartInfoEngine
            SyncLock Engines
                Dim engine As SmartInfoEngine = Nothing
                If Not Engines.TryGetValue(engineIndex, engine) Then
                    engine = New SmartInfoEngine With {.StationId = stationId, .Engines = Me}
                    Engines(engineIndex) = engine
                End If
                Return engine
            End SyncLock
        End Function
    End Class

    ''' <summary>One SmartInfo display: the station it follows and the item it shows (Nothing when cleared).</summary>
    Partial Public Class SmartInfoEngine
        Public Property StationId As Integer
        Public ReadOnly Property DisplayedMediaItem As MediaItem
        Public ReadOnly Property DisplayedLogItem As LogItem

        Public Sub DisplayMediaItem(item As MediaItem)
            _DisplayedLogItem = Nothing
            _DisplayedMediaItem = item
        End Sub

        Public Sub DisplayLogItem(stationId As Integer, item As LogItem, relatedItems As List(Of LogItem))
            Me.StationId = stationId
            _DisplayedLogItem = item
            _DisplayedMediaItem = item?.MediaItem
        End Sub

        Public Sub ClearDisplay()
            _DisplayedLogItem = Nothing
            _DisplayedMediaItem = Nothing
        End Sub
    End Class
End Namespace
