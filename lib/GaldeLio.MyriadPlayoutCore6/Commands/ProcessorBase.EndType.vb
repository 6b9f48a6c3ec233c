Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadPlayoutCore6.Commands
    Partial Public Class ProcessorBase
        ''' <summary>The player action that ends a player command's wait: started, paused, closed or cued.</summary>
        Protected Shared Function GetEndTypeFromCommandType(commandType As PlayersCommandTypeEnum) As MediaPlayerState.PlayerEventArgs.ActionEnum
            Select Case commandType
                Case PlayersCommandTypeEnum.Pause, PlayersCommandTypeEnum.PausePlay, PlayersCommandTypeEnum.QuickPause, PlayersCommandTypeEnum.PauseAtItem
                    Return MediaPlayerState.PlayerEventArgs.ActionEnum.ePaused
                Case PlayersCommandTypeEnum.Close, PlayersCommandTypeEnum.CloseAll, PlayersCommandTypeEnum.CloseAtItem
                    Return MediaPlayerState.PlayerEventArgs.ActionEnum.eClosed
                Case PlayersCommandTypeEnum.QuickCue, PlayersCommandTypeEnum.Recue
                    Return MediaPlayerState.PlayerEventArgs.ActionEnum.eCued
                Case Else
                    Return MediaPlayerState.PlayerEventArgs.ActionEnum.ePlaying
            End Select
        End Function
    End Class
End Namespace
