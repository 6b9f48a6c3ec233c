Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadDatabaseCore6
    Partial Public Class MyriadMedia
        ' The reads the REST API, the hub and the commands make for a station. An item's row holds
        ' all of its details, so the station and the details asked for read the same row.

        Public Function ReadItem(mediaId As Integer, stationId As Integer, additionalInfo As MediaItemAdditionalInfoEnum, includeDeleted As Boolean, silentMode As Boolean) As MediaItem
            Return ReadItem(mediaId, silentMode)
        End Function

        Public Function ReadItemsRangeAsync(startId As Integer, endId As Integer, stationId As Integer, includeDeleted As Boolean, additionalInfo As MediaItemAdditionalInfoEnum, silentMode As Boolean) As Task(Of MediaItems)
            Return ReadItemsRangeAsync(startId, endId, stationId, 0, silentMode, additionalInfo, MediaItemExtraInfoEnum.None, includeDeleted)
        End Function
    End Class
End Namespace
