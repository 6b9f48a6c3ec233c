Imports GaldeLio.MyriadCoreGrpc6
Imports GaldeLio.MyriadMediaEngineCore6.MediaPlayerState
Imports GaldeLio.MyriadMediaEngineCore6.MediaPlayerState.PlayerEventArgs
Imports GaldeLio.SmoothStream6
Imports Newtonsoft.Json

Namespace GaldeLio.MyriadMediaEngineCore6.Connections
    ''' <summary>
    ''' A player of a media engine host: cue, play, pause and close go to the host over gRPC, and
    ''' its state follows what the host calls back.
    ''' </summary>
    Public Class MediaPlayerRemote
        Inherits MediaPlayerBase

        Private ReadOnly _Client As MyriadCoreGrpc6.MediaEngine.MediaEngineClient

        Public Sub New(engine As MediaEngine, reference As Integer, client As MyriadCoreGrpc6.MediaEngine.MediaEngineClient)
            MyBase.New(engine, reference)
            _Client = client
        End Sub

        ''' <summary>The position the host last reported.</summary>
        Public Property RemotePosition As TimeSpan

        Friend Sub ReadSummaryState(summary As MediaPlayerSummaryState)
            State.Status = summary.Status
            State.MediaItem = summary.MediaItem
            RemotePosition = summary.Position
            State.PlayedTimeActual = summary.Position
            CurrentVolume = summary.CurrentVolume
            DefaultVolume = summary.DefaultVolume
        End Sub

#Region "Commands to the host"

        Public Overrides Async Function CueItemAsync(item As MediaItem, params As ItemParams) As Task(Of Boolean)
            LogReference = If(params?.LogReference, 0)
            Return (Await _Client.CueItemAsync(New PlayerItemRequest With {.PlayerReference = Reference, .MediaItemJson = JsonConvert.SerializeObject(item), .ItemParamsJson = JsonConvert.SerializeObject(params)})).Result
        End Function

        Public Overrides Async Function PlayAsync(source As ActionSourceEnum) As Task(Of Boolean)
            Return (Await _Client.PlayAsync(New PlayerBasicRequest With {.PlayerReference = Reference, .ActionSource = source})).Result
        End Function

        Public Overrides Async Function PauseAsync(source As ActionSourceEnum) As Task(Of Boolean)
            Return (Await _Client.PauseAsync(New PlayerBasicRequest With {.PlayerReference = Reference, .ActionSource = source})).Result
        End Function

        Public Overrides Async Function CloseAsync(Optional source As ActionSourceEnum = ActionSourceEnum.eNone) As Task(Of Boolean)
            Return (Await _Client.CloseAsync(New PlayerBasicRequest With {.PlayerReference = Reference, .ActionSource = source})).Result
        End Function

#End Region

#Region "Calls back from the host"

        Public Sub Action(e As PlayerEventArgs)
            Select Case e.Action
                Case ActionEnum.eOpened
                    State.Status = StatusEnum.eOpening
                Case ActionEnum.eCued
                    State.Status = StatusEnum.eCued
                Case ActionEnum.ePlaying
                    State.Status = StatusEnum.ePlaying
                Case ActionEnum.ePaused
                    State.Status = StatusEnum.ePaused
                Case ActionEnum.eClosed
                    State.Status = StatusEnum.eReady
            End Select
            State.MediaItem = If(e.Action = ActionEnum.eClosed, Nothing, If(e.MediaItem, State.MediaItem))
            State.ClosingInProgress = ClosingActions.Contains(e.Action)
            RaiseActionEvent(e)
        End Sub

        ''' <summary>A preview player's action; the player does not handle it itself.</summary>
        Public Function PreviewAction(e As PlayerEventArgs) As Boolean
            RaiseActionEvent(e)
            Return False
        End Function

        Public Sub MediaItemChanged(item As MediaItem)
            State.MediaItem = item
        End Sub

        Public Sub ItemCued(e As ItemCuedEventArgs)
            State.MediaItem = e.MediaItem
            State.Status = StatusEnum.eCued
        End Sub

        Public Sub CurrentVolumeChanged(volume As Single)
            CurrentVolume = volume
        End Sub

        Public Sub DefaultVolumeChanged(volume As Single)
            DefaultVolume = volume
        End Sub

        Public Sub PositionLevelsChanged(e As PositionLevelChangedEventArgs)
            RemotePosition = e.Position
            State.PlayedTimeActual = e.Position
        End Sub

        Public Sub PositionNotification(notification As AudioPlayer.PositionNotification)
            RaisePositionNotificationEvent(notification)
        End Sub

#End Region
    End Class
End Namespace
