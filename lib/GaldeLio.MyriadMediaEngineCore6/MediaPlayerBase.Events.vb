Imports GaldeLio.MyriadMediaEngineCore6.MediaPlayerState
Imports GaldeLio.SmoothStream6

Namespace GaldeLio.MyriadMediaEngineCore6
    Partial Public Class MediaPlayerBase
        ''' <summary>Lets a player whose work is done elsewhere (a remote player) report what happened.</summary>
        Protected Sub RaiseActionEvent(e As PlayerEventArgs)
            RaiseEvent ActionEvent(Me, e)
        End Sub

        ''' <summary>The actions a close raises, while State.ClosingInProgress, before eClosed.</summary>
        Protected Shared ReadOnly ClosingActions As PlayerEventArgs.ActionEnum() = {PlayerEventArgs.ActionEnum.Stopping, PlayerEventArgs.ActionEnum.Closing, PlayerEventArgs.ActionEnum.ActionStop,
            PlayerEventArgs.ActionEnum.Stop, PlayerEventArgs.ActionEnum.StopAudio, PlayerEventArgs.ActionEnum.PlayerClosed, PlayerEventArgs.ActionEnum.Stopped}

        ''' <summary>Raises each action in turn, for the item the player holds.</summary>
        Private Sub RaiseActions(source As PlayerEventArgs.ActionSourceEnum, ParamArray actions() As PlayerEventArgs.ActionEnum)
            For Each action In actions
                RaiseAction(action, source)
            Next
        End Sub

        Protected Sub RaisePositionNotificationEvent(notification As AudioPlayer.PositionNotification)
            RaiseEvent PositionNotificationEvent(Me, notification)
        End Sub
    End Class
End Namespace
