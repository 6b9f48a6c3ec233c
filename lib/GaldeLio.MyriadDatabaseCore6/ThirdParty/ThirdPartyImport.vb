Imports GaldeLio.MyriadCore6

Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>The import step the readers of other playout systems share.</summary>
    Friend Module ThirdPartyImport
        ''' <summary>
        ''' Imports one item: as mediaId when above 0, else as the item already holding its
        ''' external reference, else as the first free ID for its type. Items whose ID falls
        ''' outside startId..endId (when endId is above 0) are skipped. True when imported.
        ''' </summary>
        Public Async Function ImportItemAsync(database As MyriadDatabase, mediaId As Integer, audioFile As String, params As MyriadMedia.ImportMediaFileParams, startId As Integer, endId As Integer) As Task(Of Boolean)
            If mediaId <= 0 AndAlso Not String.IsNullOrEmpty(params.Settings.ForceExternalReference) Then mediaId = Await database.Media.FindMediaIdByExternalReferenceAsync(params.Settings.ForceExternalReference, True)
            If mediaId <= 0 Then mediaId = database.Media.FindFirstAvailableIdByItemType(If(params.Settings.ForceItemType, MediaItemTypes.Song), If(params.Settings.ForceIsSweeper, False), False, True)
            If mediaId <= 0 OrElse (endId > 0 AndAlso (mediaId < startId OrElse mediaId > endId)) Then Return False
            Dim result = Await database.Media.ImportMediaFileAsync(mediaId, audioFile, params, True)
            If Not result.Success Then Append($"Import of '{params.Settings.ForceItemTitle}' into {mediaId} failed: {result.FailureReason}")
            Return result.Success
        End Function

        ''' <summary>The next free attribute number of that station, item type and kind in the cache.</summary>
        Public Function NextAttributeNumber(database As MyriadDatabase, itemType As MediaItemTypes, attributeType As MyriadMediaEngineCore6.AttributeTypeInfo.AttributesTypeEnum) As Integer
            Return database.StationsAttributes(0).Where(Function(a) a.ItemType = itemType AndAlso a.AttributeType = attributeType).Select(Function(a) a.AttributeNumber).DefaultIfEmpty(0).Max + 1
        End Function
    End Module
End Namespace
