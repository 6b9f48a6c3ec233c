Imports GaldeLio.Common6
Imports GaldeLio.MyriadCoreGrpc6
Imports Grpc.Core
Imports GaldeLio.SmoothStream6
Imports Newtonsoft.Json

Namespace GaldeLio.MyriadMediaEngineCore6.Connections.GrpcConnections
    ''' <summary>
    ''' Passes a player's actions, items, positions, volumes and position notifications to a
    ''' client's callback service, once that client is connected; an ended item is its to handle.
    ''' </summary>
    Public Class MediaPlayerHostGrpc
        Implements IDisposable

        Private ReadOnly _StationId As Integer
        Private ReadOnly _IsPublic As Boolean
        ''' <summary>
        ''' Kept so Dispose can remove the same handlers from the same player.
        ''' </summary>
        Private ReadOnly _Player As MediaPlayerBase

        ''' <summary>Gives the callback client, or Nothing while there is none.</summary>
        Public Property GetGrpcCallbackClientHandler As Func(Of MediaEngineCallback.MediaEngineCallbackClient)

        ''' <summary>
        ''' Subscribes at once; until GetGrpcCallbackClientHandler gives a client, Send drops the
        ''' events.
        ''' </summary>
        Public Sub New(stationId As Integer, player As MediaPlayerBase, isPublic As Boolean)
            _StationId = stationId
            _Player = player
            _IsPublic = isPublic
            AddHandler player.ActionEvent, AddressOf Player_ActionEvent
            AddHandler player.CurrentVolumeChangedEvent, AddressOf Player_CurrentVolumeChanged
            AddHandler player.DefaultVolumeChangedEvent, AddressOf Player_DefaultVolumeChanged
            AddHandler player.PositionNotificationEvent, AddressOf Player_PositionNotification
            AddHandler player.MediaItemChangedEvent, AddressOf Player_MediaItemChanged
            AddHandler player.ItemCuedEvent, AddressOf Player_ItemCued
            AddHandler player.PositionLevelsChangedEvent, AddressOf Player_PositionLevelsChanged
        End Sub

        ''' <summary>Calls the client, in the order of the player's events; a failed call is logged.</summary>
        Private Sub Send(callback As Action(Of MediaEngineCallback.MediaEngineCallbackClient))
            ' Asked on every event, so a client that connects later gets the events from then on;
            ' a Nothing handler or a Nothing client drops the event.
            Dim client = GetGrpcCallbackClientHandler?.Invoke
            If client Is Nothing Then Return
            Try
                ' The call blocks on the thread that raised the event, which keeps the events in
                ' order and holds the player until the client answers.
                callback(client)
            Catch ex As RpcException
                ReportError("calling back the media engine client", ex, True)
            End Try
        End Sub

        ''' <summary>An ended item is previewed by the client, which may deal with it itself (keep it paused): its answer is the player's.</summary>
        Private Sub Player_ActionEvent(sender As MediaPlayerBase, e As MediaPlayerState.PlayerEventArgs)
            ' The event args are serialised once, before the branch, so both calls send the same
            ' JSON.
            Dim request As New ActionRequest With {.PlayerReference = sender.Reference, .PlayerEventArgsJson = JsonConvert.SerializeObject(e)}
            If e.Action = MediaPlayerState.PlayerEventArgs.ActionEnum.Ended Then
                ' OrElse skips PreviewAction when the event is already handled, so the client then
                ' hears nothing of that Ended. With no client or a failed call, Handled keeps its
                ' old value.
                Send(Sub(client) e.Handled = e.Handled OrElse client.PreviewAction(request).Handled)
            Else
                ' Other actions are only reported; the client's reply is not read.
                Send(Sub(client) client.Action(request))
            End If
        End Sub

        Private Sub Player_CurrentVolumeChanged(sender As MediaPlayerBase, volume As Single)
            ' The current and default volume changes send the same request shape to different
            ' client calls.
            Send(Sub(client) client.CurrentVolumeChanged(New VolumeRequest With {.PlayerReference = sender.Reference, .NewVolume = volume}))
        End Sub

        Private Sub Player_DefaultVolumeChanged(sender As MediaPlayerBase, volume As Single)
            Send(Sub(client) client.DefaultVolumeChanged(New VolumeRequest With {.PlayerReference = sender.Reference, .NewVolume = volume}))
        End Sub

        Private Sub Player_PositionNotification(sender As MediaPlayerBase, notification As AudioPlayer.PositionNotification)
            ' The notification travels as JSON, like the items, cue info and levels below.
            Send(Sub(client) client.PositionNotification(New PositionNotificationRequest With {.PlayerReference = sender.Reference, .PositionNotificationJson = JsonConvert.SerializeObject(notification)}))
        End Sub

        Private Sub Player_MediaItemChanged(sender As MediaPlayerBase, item As MediaItem)
            Send(Sub(client) client.MediaItemChanged(New ItemChangedRequest With {.PlayerReference = sender.Reference, .MediaItemJson = JsonConvert.SerializeObject(item)}))
        End Sub

        Private Sub Player_ItemCued(sender As MediaPlayerBase, e As ItemCuedEventArgs)
            Send(Sub(client) client.ItemCued(New ItemCuedRequest With {.PlayerReference = sender.Reference, .InfoJson = JsonConvert.SerializeObject(e)}))
        End Sub

        Private Sub Player_PositionLevelsChanged(sender As MediaPlayerBase, e As PositionLevelChangedEventArgs)
            Send(Sub(client) client.PositionLevelsChanged(New PositionLevelsChangedRequest With {.PlayerReference = sender.Reference, .PositionLevelsJson = JsonConvert.SerializeObject(e)}))
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Removes the seven handlers the constructor added; the player reference is kept.
            RemoveHandler _Player.ActionEvent, AddressOf Player_ActionEvent
            RemoveHandler _Player.CurrentVolumeChangedEvent, AddressOf Player_CurrentVolumeChanged
            RemoveHandler _Player.DefaultVolumeChangedEvent, AddressOf Player_DefaultVolumeChanged
            RemoveHandler _Player.PositionNotificationEvent, AddressOf Player_PositionNotification
            RemoveHandler _Player.MediaItemChangedEvent, AddressOf Player_MediaItemChanged
            RemoveHandler _Player.ItemCuedEvent, AddressOf Player_ItemCued
            RemoveHandler _Player.PositionLevelsChangedEvent, AddressOf Player_PositionLevelsChanged
        End Sub
    End Class
End Namespace
