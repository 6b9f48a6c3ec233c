Imports GaldeLio.MyriadMediaEngineCore6.MediaPlayerState

Namespace GaldeLio.MyriadMediaEngineCore6
    ''' <summary>
    ''' Plays a media list (the pad's) on an engine's players: the list runs while a player holds it
    ''' (by the list's id) and plays; stopping closes those players.
    ''' </summary>
    Public Class MediaListPlayer
        Public Enum CloseItemLevelEnum
            All
        End Enum

        Public Property RaisePlayLogEvents As Boolean = True
        Public Property MediaList As MediaList
        Public Property MediaPlayers As MediaPlayers
        Public Property IsLoopMode As Boolean

        Private Function ListPlayers() As List(Of MediaPlayerBase)
            If MediaList Is Nothing OrElse MediaPlayers Is Nothing Then Return New List(Of MediaPlayerBase)
            Return MediaPlayers.Players.Values.Where(Function(p) p.State.MediaItem IsNot Nothing AndAlso p.MediaId = MediaList.MediaId).ToList()
        End Function

        Public ReadOnly Property IsListRunning As Boolean
            Get
                Return ListPlayers().Any(Function(p) p.State.Status = StatusEnum.ePlaying)
            End Get
        End Property

        Public Async Function StopListAsync(level As CloseItemLevelEnum, source As PlayerEventArgs.ActionSourceEnum) As Task
            For Each player In ListPlayers()
                Await player.CloseAsync(source)
            Next
        End Function
    End Class
End Namespace
