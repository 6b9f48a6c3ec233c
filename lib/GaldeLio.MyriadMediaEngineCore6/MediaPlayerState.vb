Namespace GaldeLio.MyriadMediaEngineCore6
    ''' <summary>What a player is doing: its status, the item and the loop that is active.</summary>
    Public Class MediaPlayerState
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

        Public Property Status As StatusEnum = StatusEnum.eReady
        Public Property MediaItem As MediaItem
        Public Property ActiveLoop As MediaTiming

        ''' <summary>Something a player did, to whom it happened and who asked for it.</summary>
        Public Class PlayerEventArgs
            Inherits System.EventArgs

            Public Enum ActionEnum
                eOpened
                eCued
                ePlaying
                ePaused
                eItemChanged
                eClosed
                [Stop] = ePaused
                Stopped = ePaused
                Pause = ePaused
                PauseAudio = ePaused
                StopAudio = ePaused
                StopCommand = ePaused
                StopAndFadeOut = ePaused
                Play = ePlaying
                PlayAudio = ePlaying
                Start = ePlaying
                FadeToPlayCommand = ePlaying
                Playing = ePlaying
                Paused = ePaused
                PlayerInitialise = eOpened
                PlayerLoad = eCued
                PlayerLoadCd = eCued
                MediaLoad = eItemChanged
                Complete = eClosed
                PlayerClosed = eClosed
                StoppedWithoutClosing = ePaused
                PausedAtEnd = ePaused
                ResumeCue = eCued
                ActionStop = eClosed
                ActionPause = ePaused
                Ended = eClosed
                OnPlayEnded = eClosed
                OnPositionNotification = 6
                Stopping = ePaused
                Pausing = ePaused
                StopInterrupted = ePaused
                Closing = eClosed
                Started = ePlaying
                AboutToPlay = ePlaying
                AboutToPlayFromFade = ePlaying
                LoadedForPlayback = eCued
                Cued = eCued
                TransitionToFading = 7
                CurrentSectionPositionChanged = 8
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
