Namespace GaldeLio.MyriadMediaEngineCore6
    ''' <summary>What a player is doing: its status, the item and the loop that is active.</summary>
    Public Class MediaPlayerState
        Implements ComponentModel.INotifyPropertyChanged

        <Flags>
        Public Enum StatusEnum
            eReady = 1
            eOpening = 2
            eCueing = 4
            eCued = 8
            ePlaying = 16
            ePaused = 32
            eAny = eReady Or eOpening Or eCueing Or eCued Or ePlaying Or ePaused
            Playing = ePlaying
            Unknown = 0
            IsUnborn = 0
            Zero = 0
            None = 0
            Closing = 64
            [Error] = 128
            OutOfSyncError = 256
            Empty = eReady
            Idle = eReady
            NotEmpty = eOpening Or eCueing Or eCued Or ePlaying Or ePaused
            Starting = 512
            PlayingStopping = 1024
            Stopped = eCued
            Paused = ePaused
            Cued = eCued
            Closed = eReady
            NoMedia = eReady
            NoMediaLoaded = eReady
            Pausing = 2048
        End Enum

        ''' <summary>The player states that a status is compared with: playing.</summary>
        Public Enum StateEnum
            Play = StatusEnum.ePlaying
        End Enum

        Public Enum VolumeChangeReasonEnum
            eNone
            eFade
            eUser
            User = eUser
            PauseFaded
        End Enum

        Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

        Private _Status As StatusEnum = StatusEnum.eReady

        ''' <summary>The player's status; a change is notified, so the status windows follow it.</summary>
        Public Property Status As StatusEnum
            Get
                Return _Status
            End Get
            Set(value As StatusEnum)
                If _Status = value Then Return
                _Status = value
                RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(NameOf(Status)))
            End Set
        End Property

        Public Property MediaItem As MediaItem
        Public Property ActiveLoop As MediaTiming

        ''' <summary>Something a player did, to whom it happened and who asked for it.</summary>
        Public Class PlayerEventArgs
            Inherits System.EventArgs

            ''' <summary>
            ''' What happened. A cue raises PlayerInitialise, eOpened, PlayerLoad, LoadedForPlayback, Cued and
            ''' eCued; a play AboutToPlay and Start, then ePlaying, Play, PlayAudio, Playing, Started, ResumeCue,
            ''' MediaLoad and FadeToPlayCommand; a pause Pausing and ActionPause, then ePaused, Paused (32),
            ''' Pause, PauseAudio and StopCommand; a close Stopping, Closing, ActionStop, Stop, StopAudio,
            ''' PlayerClosed and Stopped (48) while ClosingInProgress, then eClosed. At the end of the list come
            ''' OnPlayEnded, Ended and Complete; PreviewModeChanged (8193) carries the new preview mode in NewValue.
            ''' </summary>
            Public Enum ActionEnum
                eOpened
                eCued
                ePlaying
                ePaused
                eItemChanged
                eClosed
                OnPositionNotification = 6
                TransitionToFading = 7
                CurrentSectionPositionChanged = 8
                PlayerInitialise = 64
                PlayerLoad
                PlayerLoadCd
                LoadedForPlayback
                Cued
                AboutToPlay
                AboutToPlayFromFade
                Start
                Play
                PlayAudio
                Playing
                Started
                ResumeCue
                MediaLoad
                FadeToPlayCommand
                Pausing
                ActionPause
                Pause
                PauseAudio
                StopCommand
                StoppedWithoutClosing
                PausedAtEnd
                Stopping
                Closing
                ActionStop
                [Stop]
                StopAudio
                StopAndFadeOut
                StopInterrupted
                PlayerClosed
                OnPlayEnded
                Ended
                Complete
                Paused = 32
                Stopped = 48
                PreviewModeChanged = 8193
            End Enum

            Public Enum ActionSourceEnum
                eNone
                eUser
                eAutomation
                Unknown
                UserInterface
                HardwareInput
                None = eNone
                User = eUser
                RESTApi
                Remote
                Internal
                Manual = eUser
            End Enum

            Public Property Action As ActionEnum
            Public Property MediaItem As MediaItem
            Public Property ActionSource As ActionSourceEnum
        End Class
    End Class
End Namespace
