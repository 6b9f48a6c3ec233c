Imports GaldeLio.Common6
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadPlayoutCore6.AutoPlayer
    Partial Public Class AutoPlayerContext
        Public Property AutoPlayerEngine As AutoPlayerEngine
        Public Property Settings As AutoPlayerSettings
    End Class

    ''' <summary>
    ''' A station's auto player: a media engine of its own that plays the station's auto player list
    ''' (AutoPlayerSettings) from its first player, one item after the other.
    ''' </summary>
    Public Class AutoPlayerEngine
        Implements IDisposable

        Private ReadOnly _Context As AutoPlayerContext
        Private ReadOnly _EngineSettings As MediaEngineSettings

        Public Sub New(context As AutoPlayerContext, engineSettings As MediaEngineSettings)
            _Context = context
            _EngineSettings = engineSettings
        End Sub

        Public ReadOnly Property MediaEngine As MediaEngine

        ''' <summary>Makes the auto player's engine and its players; False when they could not be made.</summary>
        Public Async Function CreateMediaEngineAsync(resolveMediaLocationAsync As Func(Of MediaPlayerBase, MediaItem, Task), playerType As MediaEngine.PlayerTypeEnum, remoteAddress As String) As Task(Of Boolean)
            _MediaEngine = New MediaEngine With {.ResolveMediaLocationAsync = resolveMediaLocationAsync, .Settings = _EngineSettings}
            Return If((Await _MediaEngine.CreatePlayersAsync(playerType, _Context.CmdLineSilent))?.Result, False)
        End Function

        ''' <summary>Cues the list's items on the first player and plays them; False with no engine, player or items.</summary>
        Public Function Start() As Boolean
            Dim player = _MediaEngine?.MediaPlayers.Players.Values.FirstOrDefault
            Dim items = If(_Context.Settings?.MediaIds, New List(Of Integer)).Select(Function(id) _Context.MyriadDatabase?.Media.ReadItem(id, True)).Where(Function(item) item IsNot Nothing).ToList
            If player Is Nothing OrElse items.Count = 0 Then Return False
            Dim list As New MediaList
            list.AddRange(items.Select(Function(item) New MediaListItem With {.MediaItem = item}))
            Task.Run(Async Function()
                         If Await player.CueListAsync(list, New MediaPlayerBase.ItemParams) Then Await player.PlayAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.eAutomation)
                     End Function)
            Return True
        End Function

        Public Async Function StopAsync() As Task
            For Each player In If(_MediaEngine?.MediaPlayers.Players.Values.ToList, New List(Of MediaPlayerBase))
                Await player.CloseAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.eAutomation)
            Next
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            _MediaEngine?.TerminatePlayersAsync()
            _MediaEngine = Nothing
        End Sub
    End Class
End Namespace
