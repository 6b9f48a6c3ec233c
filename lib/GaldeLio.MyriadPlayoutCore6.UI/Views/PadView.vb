Imports GaldeLio.MyriadMediaEngineCore6.MediaPlayerState.PlayerEventArgs

Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>The pad tile: the media the pad's list player holds, cleared, added to and sent to a player.</summary>
    Public Class PadView
        Inherits ViewTileBase
        Implements IViewTileDatabase

        Public ReadOnly Property MediaListPlayer As MediaListPlayer
        Public ReadOnly Property MediaListViewModel As MediaListViewModel
        Public Property MyriadDatabase As MyriadDatabase Implements IViewTileDatabase.MyriadDatabase
        Public Property AppCallback As IAppCallback Implements IViewTileDatabase.AppCallback
        ''' <summary>Whether the log is allowed, so that pad items may be sent to it.</summary>
        Public Property IsLogEnabled As Boolean

        Sub New(player As MediaListPlayer)
            MediaListPlayer = player
            MediaListViewModel = New MediaListViewModel(player)
        End Sub

        ''' <summary>Empties the pad; False when there is no list or the list runs.</summary>
        Public Function ClearPad() As Boolean
            If MediaListPlayer?.MediaList Is Nothing OrElse MediaListPlayer.IsListRunning Then Return False
            MediaListPlayer.MediaList.ClearItems()
            RefreshDetails()
            Return True
        End Function

        ''' <summary>Cues the pad's items in the player with this index (from 1); False when there is none or the cue fails.</summary>
        Public Async Function SendToPlayerAsync(playerIndex As Integer) As Task(Of Boolean)
            Dim player As MediaPlayerBase = Nothing
            If MediaListPlayer?.MediaList Is Nothing OrElse MediaListPlayer.MediaPlayers Is Nothing OrElse
               Not MediaListPlayer.MediaPlayers.Players.TryGetValue(playerIndex, player) Then Return False
            Return Await player.CueListAsync(MediaListPlayer.MediaList, Nothing)
        End Function

        Protected Overrides Function GetDetails() As IEnumerable(Of String)
            If MediaListPlayer?.MediaList Is Nothing Then Return {}
            Return MediaListPlayer.MediaList.Items.Select(Function(i) If(i.IsPause, "--", i.MediaItem?.Title))
        End Function
    End Class
End Namespace
