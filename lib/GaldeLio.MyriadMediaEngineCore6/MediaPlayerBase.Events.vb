Imports GaldeLio.MyriadMediaEngineCore6.MediaPlayerState
Imports GaldeLio.SmoothStream6

Namespace GaldeLio.MyriadMediaEngineCore6
    Partial Public Class MediaPlayerBase
        ''' <summary>The player has opened another item (cued, or the next of its list).</summary>
        Public Event MediaItemChangedEvent(sender As MediaPlayerBase, item As MediaItem)
        Public Event ItemCuedEvent(sender As MediaPlayerBase, e As ItemCuedEventArgs)
        ''' <summary>The position of the playing item, every tenth of a second of it.</summary>
        Public Event PositionLevelsChangedEvent(sender As MediaPlayerBase, e As PositionLevelChangedEventArgs)

        Private Shared ReadOnly PositionReportInterval As TimeSpan = TimeSpan.FromMilliseconds(100)
        Private _LastPositionReport As TimeSpan

        ''' <summary>Reports the position once it has moved (on, or back by a loop or seek) by the interval since the last report.</summary>
        Private Sub ReportPosition(position As TimeSpan)
            If (position - _LastPositionReport).Duration < PositionReportInterval Then Return
            _LastPositionReport = position
            RaiseEvent PositionLevelsChangedEvent(Me, New PositionLevelChangedEventArgs With {.Position = position})
        End Sub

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
