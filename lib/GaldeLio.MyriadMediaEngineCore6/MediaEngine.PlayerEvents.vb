Namespace GaldeLio.MyriadMediaEngineCore6
    Partial Public Class MediaEngine
        ''' <summary>A player of the engine is about to report an action; a handler may set e.Handled.</summary>
        Public Event PreviewActionEvent(sender As MediaEngine, player As MediaPlayerBase, e As MediaPlayerState.PlayerEventArgs)
        ''' <summary>A player of the engine did something (cued, played, paused, closed...).</summary>
        Public Event ActionEvent(sender As MediaEngine, player As MediaPlayerBase, e As MediaPlayerState.PlayerEventArgs)

        Friend Sub OnPlayerAction(player As MediaPlayerBase, e As MediaPlayerState.PlayerEventArgs)
            RaiseEvent PreviewActionEvent(Me, player, e)
            RaiseEvent ActionEvent(Me, player, e)
        End Sub
    End Class
End Namespace
