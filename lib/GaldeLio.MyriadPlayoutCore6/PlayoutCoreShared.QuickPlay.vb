Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadPlayoutCore6
    Partial Public Class PlayoutCoreShared
        ''' <summary>Cues the item (see QuickCueMediaItemAsync) and plays it; Nothing when it could not be played.</summary>
        Public Shared Async Function QuickPlayMediaItemAsync(params As QuickPlayParams, silentMode As Boolean) As Task(Of MediaPlayerBase)
            Dim player = Await QuickCueMediaItemAsync(params, silentMode)
            If player Is Nothing OrElse Not Await player.PlayAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.User) Then Return Nothing
            Return player
        End Function

        ''' <summary>Cues the item on the player asked for, else on the engine's first free player; Nothing when none took it.</summary>
        Public Shared Async Function QuickCueMediaItemAsync(params As QuickPlayParams, silentMode As Boolean) As Task(Of MediaPlayerBase)
            If params?.Item Is Nothing OrElse params.MediaEngine Is Nothing Then Return Nothing
            Dim player As MediaPlayerBase = Nothing
            If params.ForcePlayerIndex >= 0 Then
                params.MediaEngine.MediaPlayers.Players.TryGetValue(params.ForcePlayerIndex, player)
            Else
                player = params.MediaEngine.MediaPlayers.GetAvailablePlayer(params.Item.ContentType)
            End If
            If player Is Nothing Then
                ReportError($"Cueing media item {params.Item.MediaId}: no player is free", Nothing, silentMode)
                Return Nothing
            End If
            If Not Await player.CueItemAsync(params.Item, New MediaPlayerBase.ItemParams) Then Return Nothing
            Return player
        End Function
    End Class
End Namespace
