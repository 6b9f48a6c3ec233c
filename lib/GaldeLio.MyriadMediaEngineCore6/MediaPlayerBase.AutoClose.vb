Imports GaldeLio.MyriadMediaEngineCore6.MediaPlayerState.PlayerEventArgs

Namespace GaldeLio.MyriadMediaEngineCore6
    Partial Public Class MediaPlayerBase
        ''' <summary>When the list ends, the player closes; otherwise it cues its item again from the start.</summary>
        Public Property AutoCloseAtEnd As Boolean = True

        ''' <summary>Plays, pauses or closes for no named source.</summary>
        Public Function PlayAsync() As Task(Of Boolean)
            Return PlayAsync(ActionSourceEnum.eNone)
        End Function

        Public Function PauseAsync() As Task(Of Boolean)
            Return PauseAsync(ActionSourceEnum.eNone)
        End Function

        Public Function CloseAsync() As Task(Of Boolean)
            Return CloseAsync(ActionSourceEnum.eNone)
        End Function
    End Class
End Namespace
