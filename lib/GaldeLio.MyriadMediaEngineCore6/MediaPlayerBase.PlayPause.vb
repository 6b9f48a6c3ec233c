Imports GaldeLio.MyriadMediaEngineCore6.MediaPlayerState.PlayerEventArgs

Namespace GaldeLio.MyriadMediaEngineCore6
    Partial Public Class MediaPlayerBase
        ''' <summary>Pauses a playing player, else plays it (a play/pause key).</summary>
        Public Function PlayPauseAsync(source As ActionSourceEnum) As Task(Of Boolean)
            Return If(State.IsPlaying, PauseAsync(source), PlayAsync(source))
        End Function
    End Class
End Namespace
