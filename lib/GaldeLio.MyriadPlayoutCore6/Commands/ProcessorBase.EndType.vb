Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadPlayoutCore6.Commands
    Partial Public Class ProcessorBase
        ''' <summary>The start modes a Recorder.Record command may name, for its help text.</summary>
        Public Shared Function GetValidRecorderStartModeString() As String
            Return String.Join(", ", [Enum].GetNames(GetType(SmoothStream6.AudioRecorderBase.RecordFileParams.StartModeEnum)))
        End Function

        ''' <summary>
        ''' The player action that ends a player command's wait: started, paused, closed or cued. PausePlay
        ''' and QuickPause play the item and wait for it to play to its end (as QuickPause of a command
        ''' item waits for the command's outcome, where QuickPlay doesn't wait).
        ''' </summary>
        Protected Shared Function GetEndTypeFromCommandType(commandType As PlayersCommandTypeEnum) As MediaPlayerState.PlayerEventArgs.ActionEnum
            Select Case commandType
                Case PlayersCommandTypeEnum.Pause, PlayersCommandTypeEnum.PauseAtItem
                    Return MediaPlayerState.PlayerEventArgs.ActionEnum.ePaused
                Case PlayersCommandTypeEnum.PausePlay, PlayersCommandTypeEnum.QuickPause
                    Return MediaPlayerState.PlayerEventArgs.ActionEnum.Complete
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
