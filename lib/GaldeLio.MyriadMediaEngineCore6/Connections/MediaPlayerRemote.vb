Imports GaldeLio.MyriadCoreGrpc6
Imports GaldeLio.MyriadMediaEngineCore6.MediaPlayerState
Imports GaldeLio.MyriadMediaEngineCore6.MediaPlayerState.PlayerEventArgs
Imports GaldeLio.SmoothStream6
Imports Microsoft.AspNet.SignalR.Client
Imports Newtonsoft.Json

Namespace GaldeLio.MyriadMediaEngineCore6.Connections
    ''' <summary>
    ''' A player of a media engine host: cue (an item or a list), play, pause, close, re-cue, seek,
    ''' fades and mutes go to the host over gRPC (or to its SignalR hub), and its state follows what
    ''' the host calls back.
    ''' </summary>
    Public Class MediaPlayerRemote
        Inherits MediaPlayerBase

        Private ReadOnly _Client As MyriadCoreGrpc6.MediaEngine.MediaEngineClient
        Private ReadOnly _Hub As IHubProxy

        Public Sub New(engine As MediaEngine, reference As Integer, client As MyriadCoreGrpc6.MediaEngine.MediaEngineClient)
            MyBase.New(engine, reference)
            _Client = client
        End Sub

        Public Sub New(engine As MediaEngine, reference As Integer, hub As IHubProxy)
            MyBase.New(engine, reference)
            _Hub = hub
        End Sub

        ''' <summary>The position the host last reported for the item; from zero once an item is cued, changed or closed (the state's played time too, but at a close).</summary>
        Public Property RemotePosition As TimeSpan

        Public Overrides ReadOnly Property Position As TimeSpan
            Get
                Return RemotePosition
            End Get
        End Property

        ''' <summary>The id of the list cued here (the pad's) while the host's player holds it.</summary>
        Private _ListId As Integer?

        ''' <summary>As a local player's: the id of the list cued here, else of the item the host's player holds, as it last told (0 once closed).</summary>
        Public Overrides ReadOnly Property MediaId As Integer
            Get
                Return If(State.MediaItem Is Nothing, 0, If(_ListId, State.MediaItem.MediaId))
            End Get
        End Property

        Friend Sub ReadSummaryState(summary As MediaPlayerSummaryState)
            State.Status = summary.Status
            State.MediaItem = summary.MediaItem
            RemotePosition = summary.Position
            State.PlayedTimeActual = summary.Position
            CurrentVolume = summary.CurrentVolume
            DefaultVolume = summary.DefaultVolume
        End Sub

#Region "Commands to the host"

        ''' <summary>Cues the item on the host; the player is cued as soon as the host says so, so that no one else takes it.</summary>
        Public Overrides Async Function CueItemAsync(item As MediaItem, params As ItemParams) As Task(Of Boolean)
            LogReference = If(params?.LogReference, 0)
            _ListId = Nothing
            Return Await CuedAsync(If(_Hub IsNot Nothing, Await InvokeAsync("CueItem", Reference, item, params),
                (Await _Client.CueItemAsync(New PlayerItemRequest With {.PlayerReference = Reference, .MediaItemJson = JsonConvert.SerializeObject(item), .ItemParamsJson = JsonConvert.SerializeObject(params)})).Result))
        End Function

        ''' <summary>Cues the list (the pad's) on the host, as an item.</summary>
        Public Overrides Async Function CueListAsync(list As MediaList, params As ItemParams) As Task(Of Boolean)
            LogReference = If(params?.LogReference, 0)
            _ListId = list.MediaId
            Return Await CuedAsync(If(_Hub IsNot Nothing, Await InvokeAsync("CueList", Reference, list, params),
                (Await _Client.CueListAsync(New CueListRequest With {.PlayerReference = Reference, .MediaListJson = JsonConvert.SerializeObject(list), .ItemParamsJson = JsonConvert.SerializeObject(params)})).Result))
        End Function

        Private Async Function CuedAsync(cued As Boolean) As Task(Of Boolean)
            If cued Then
                State.Status = StatusEnum.eCued
                RemotePosition = TimeSpan.Zero
                State.PlayedTimeActual = TimeSpan.Zero
                ' The item plays at the volume set here (the audio engine's default), not at the one a fade left on the host.
                If _Hub IsNot Nothing Then Await InvokeAsync("SetCurrentVolume", Reference, CurrentVolume) Else Await _Client.SetCurrentVolumeAsync(New SetVolumeRequest With {.PlayerReference = Reference, .NewVolume = CurrentVolume})
            End If
            Return cued
        End Function

        Public Overrides Async Function PlayAsync(source As ActionSourceEnum) As Task(Of Boolean)
            If _Hub IsNot Nothing Then Return Await InvokeAsync("Play", Reference, source)
            Return (Await _Client.PlayAsync(New PlayerBasicRequest With {.PlayerReference = Reference, .ActionSource = source})).Result
        End Function

        Public Overrides Async Function PauseAsync(source As ActionSourceEnum) As Task(Of Boolean)
            If _Hub IsNot Nothing Then Return Await InvokeAsync("Pause", Reference, source)
            Return (Await _Client.PauseAsync(New PlayerBasicRequest With {.PlayerReference = Reference, .ActionSource = source})).Result
        End Function

        Public Overrides Async Function CloseAsync(Optional source As ActionSourceEnum = ActionSourceEnum.eNone) As Task(Of Boolean)
            If _Hub IsNot Nothing Then Return Await InvokeAsync("Close", Reference, source)
            Return (Await _Client.CloseAsync(New PlayerBasicRequest With {.PlayerReference = Reference, .ActionSource = source})).Result
        End Function

        ''' <summary>The host fades the item out and closes its player.</summary>
        Public Overrides Async Function FadeAsync(start As TimeSpan, duration As TimeSpan, notifyVolume As Boolean, reason As VolumeChangeReasonEnum) As Task(Of Boolean)
            If _Hub IsNot Nothing Then Return Await InvokeAsync("Fade", Reference, start, duration, notifyVolume, reason)
            Return (Await _Client.FadeAsync(New FadeRequest With {.PlayerReference = Reference, .StartTimeSeconds = start.TotalSeconds, .DurationSeconds = duration.TotalSeconds, .NotifyVolume = notifyVolume, .ChangeReference = reason})).Result
        End Function

        Public Overrides Async Function FadeToAsync(start As TimeSpan, duration As TimeSpan, toVolume As Single, reason As VolumeChangeReasonEnum) As Task(Of Boolean)
            If _Hub IsNot Nothing Then Return Await InvokeAsync("FadeTo", Reference, start, duration, toVolume, reason)
            Return (Await _Client.FadeToAsync(New FadeToRequest With {.PlayerReference = Reference, .StartTimeSeconds = start.TotalSeconds, .DurationSeconds = duration.TotalSeconds, .ToVolume = toVolume, .ChangeReference = reason})).Result
        End Function

        Public Overrides Async Function MuteOutputAsync(duration As TimeSpan) As Task(Of Boolean)
            If _Hub IsNot Nothing Then Return Await InvokeAsync("Mute", Reference, duration)
            Return (Await _Client.MuteAsync(New MuteRequest With {.PlayerReference = Reference, .DurationSeconds = duration.TotalSeconds})).Result
        End Function

        Public Overrides Async Function UnMuteOutputAsync(duration As TimeSpan) As Task(Of Boolean)
            If _Hub IsNot Nothing Then Return Await InvokeAsync("UnMute", Reference, duration)
            Return (Await _Client.UnMuteAsync(New UnMuteRequest With {.PlayerReference = Reference, .DurationSeconds = duration.TotalSeconds})).Result
        End Function

        ''' <summary>The host cues its item again from the start; it reports the cue back.</summary>
        Public Overrides Async Function ReCueAsync(source As ActionSourceEnum) As Task(Of Boolean)
            If _Hub IsNot Nothing Then Return Await InvokeAsync("ReCue", Reference, source)
            Return (Await _Client.ReCueAsync(New PlayerBasicRequest With {.PlayerReference = Reference, .ActionSource = source})).Result
        End Function

        Public Overrides Async Function SeekPositionAsync(position As TimeSpan, source As ActionSourceEnum) As Task(Of Boolean)
            If _Hub IsNot Nothing Then Return Await InvokeAsync("SeekPosition", Reference, position, source)
            Return (Await _Client.SeekPositionAsync(New SeekPositionRequest With {.PlayerReference = Reference, .PositionSeconds = position.TotalSeconds, .ActionSource = source})).Result
        End Function

        Public Overrides Async Function SeekActualPositionAsync(position As TimeSpan, Optional source As ActionSourceEnum = ActionSourceEnum.eNone) As Task(Of Boolean)
            If _Hub IsNot Nothing Then Return Await InvokeAsync("SeekActualPosition", Reference, position, source)
            Return (Await _Client.SeekActualPositionAsync(New SeekPositionRequest With {.PlayerReference = Reference, .PositionSeconds = position.TotalSeconds, .ActionSource = source})).Result
        End Function

        Public Overrides Async Function SeekPercentAsync(percent As Double, source As ActionSourceEnum) As Task(Of Boolean)
            If _Hub IsNot Nothing Then Return Await InvokeAsync("SeekPercent", Reference, percent, source)
            Return (Await _Client.SeekPercentAsync(New SeekPositionPercentageRequest With {.PlayerReference = Reference, .PositionPercentage = percent, .ActionSource = source})).Result
        End Function

        Public Overrides Async Function SeekActualPercentAsync(percent As Double, source As ActionSourceEnum) As Task(Of Boolean)
            If _Hub IsNot Nothing Then Return Await InvokeAsync("SeekActualPercent", Reference, percent, source)
            Return (Await _Client.SeekActualPercentAsync(New SeekPositionPercentageRequest With {.PlayerReference = Reference, .PositionPercentage = percent, .ActionSource = source})).Result
        End Function

        ''' <summary>Calls the player's method on the host's hub; its result.</summary>
        Private Async Function InvokeAsync(method As String, ParamArray args() As Object) As Task(Of Boolean)
            Return (Await _Hub.Invoke(Of Common6.BooleanResult)(method, args)).Result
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
            ' The item comes with MediaItemChanged and ItemCued; the action's is the list's summary.
            If e.Action = ActionEnum.eClosed Then
                State.MediaItem = Nothing
                _ListId = Nothing
                RemotePosition = TimeSpan.Zero
            End If
            State.ClosingInProgress = ClosingActions.Contains(e.Action)
            RaiseActionEvent(e)
        End Sub

        ''' <summary>A preview player's action; whether a handler has dealt with it.</summary>
        Public Function PreviewAction(e As PlayerEventArgs) As Boolean
            RaiseActionEvent(e)
            Return e.Handled
        End Function

        Public Sub MediaItemChanged(item As MediaItem)
            State.MediaItem = item
            RemotePosition = TimeSpan.Zero
            State.PlayedTimeActual = TimeSpan.Zero
        End Sub

        Public Sub ItemCued(e As ItemCuedEventArgs)
            State.MediaItem = e.MediaItem
            State.Status = StatusEnum.eCued
            RemotePosition = TimeSpan.Zero
            State.PlayedTimeActual = TimeSpan.Zero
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
