Imports GaldeLio.MyriadMediaEngineCore6

Namespace Layouts
    Partial Public Class LayoutManager
        ''' <summary>
        ''' Loads an item (a media item, or a log item's media item) into a playout player: the one
        ''' given, else a free player of the first open station's engine. False when there is none.
        ''' </summary>
        Public Async Function LoadContentToExistingPlayoutPlayer(player As MediaPlayerBase, reference As String, item As Object) As Task(Of Boolean)
            Dim media = If(TryCast(item, MediaItem), TryCast(item, MyriadDatabaseCore6.LogItem)?.MediaItem)
            If media Is Nothing Then Return False
            If player Is Nothing Then player = My.Application.GetFirstActiveStation()?.MediaEngine?.MediaPlayers.GetAvailablePlayer(media.ContentType)
            If player Is Nothing Then Return False
            Return Await player.CueItemAsync(media, New MediaPlayerBase.ItemParams With {.SchedulerReference = reference})
        End Function
    End Class
End Namespace
