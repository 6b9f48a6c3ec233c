Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6.CoreClasses
Imports Microsoft.AspNet.SignalR

Namespace GaldeLio.MyriadMediaEngineCore6.Connections.SignalR
    ''' <summary>
    ''' The SignalR hub of a media engine; the program that hosts the engine says which engine and
    ''' players it serves, and who may use them.
    ''' </summary>
    Partial Public MustInherit Class EngineManagerBase(Of TCallback As Class)
        Inherits Hub(Of TCallback)

        ''' <summary>
        ''' The derived hub supplies these; the player calls in the other part reach players and the
        ''' login state only through them.
        ''' </summary>
        Public MustOverride Function GetProfileName() As StringResult
        ''' <summary>
        ''' Gates GetPlayersState and every call through OnPlayerAsync.
        ''' </summary>
        Public MustOverride Function IsAuthenticated() As Boolean
        Protected MustOverride Function GetMyMediaEngine() As MediaEngine
        ''' <summary>
        ''' Must return Nothing for an unknown reference: GetPlayersState stops on it, and
        ''' OnPlayerAsync reports it as player not found.
        ''' </summary>
        Protected MustOverride Function GetMyMediaPlayer(playerReference As Integer) As MediaPlayerBase
        Public MustOverride Function GetApplicationVersion() As Task(Of ObjectResult(Of ApplicationVersion))
        Public MustOverride Function MediaEngineStartEvents(rapidPositionUpdates As Boolean) As Task(Of BooleanResult)
        Public MustOverride Function MediaEngineStopEvents(rapidPositionUpdates As Boolean) As Task(Of BooleanResult)
        ''' <summary>
        ''' Same signature as IMediaEngineList's member, though this class does not declare that
        ''' interface.
        ''' </summary>
        Public MustOverride Function GetMediaEngineEncodersStateAsync() As Task(Of ObjectResult(Of List(Of String)))
    End Class

    ''' <summary>
    ''' Passes a player's actions, items, volumes and position notifications to the hub's clients in
    ''' the station's media engine group, as Action(playerReference, eventArgs) and so on, and its
    ''' positions to the group of the rapid updates.
    ''' </summary>
    Public Class MediaPlayerHost(Of THub As Hub)
        Implements IDisposable

        ''' <summary>
        ''' Picks the names of the SignalR groups the events go to.
        ''' </summary>
        Private ReadOnly _StationId As Integer

        Public Sub New(stationId As Integer, player As MediaPlayerBase)
            _StationId = stationId
            ' Assigned through the property so the handlers are attached.
            MediaPlayer = player
        End Sub

        Private _MediaPlayer As MediaPlayerBase

        ''' <summary>The player whose actions are passed on; a new one (the engine was rebuilt) takes the old one's place.</summary>
        Public Property MediaPlayer As MediaPlayerBase
            Get
                Return _MediaPlayer
            End Get
            Set(value As MediaPlayerBase)
                ' Detaches from the old player first, so a replaced player's events no longer
                ' reach clients and the old player's events stop calling this host.
                If _MediaPlayer IsNot Nothing Then
                    RemoveHandler _MediaPlayer.ActionEvent, AddressOf Player_ActionEvent
                    RemoveHandler _MediaPlayer.MediaItemChangedEvent, AddressOf Player_MediaItemChanged
                    RemoveHandler _MediaPlayer.ItemCuedEvent, AddressOf Player_ItemCued
                    RemoveHandler _MediaPlayer.PositionLevelsChangedEvent, AddressOf Player_PositionLevelsChanged
                    RemoveHandler _MediaPlayer.CurrentVolumeChangedEvent, AddressOf Player_CurrentVolumeChanged
                    RemoveHandler _MediaPlayer.DefaultVolumeChangedEvent, AddressOf Player_DefaultVolumeChanged
                    RemoveHandler _MediaPlayer.PositionNotificationEvent, AddressOf Player_PositionNotification
                End If
                ' Assigning the same player again removes, then re-adds, its handlers, so each
                ' event is still sent once.
                _MediaPlayer = value
                If _MediaPlayer IsNot Nothing Then
                    AddHandler _MediaPlayer.ActionEvent, AddressOf Player_ActionEvent
                    AddHandler _MediaPlayer.MediaItemChangedEvent, AddressOf Player_MediaItemChanged
                    AddHandler _MediaPlayer.ItemCuedEvent, AddressOf Player_ItemCued
                    AddHandler _MediaPlayer.PositionLevelsChangedEvent, AddressOf Player_PositionLevelsChanged
                    AddHandler _MediaPlayer.CurrentVolumeChangedEvent, AddressOf Player_CurrentVolumeChanged
                    AddHandler _MediaPlayer.DefaultVolumeChangedEvent, AddressOf Player_DefaultVolumeChanged
                    AddHandler _MediaPlayer.PositionNotificationEvent, AddressOf Player_PositionNotification
                End If
            End Set
        End Property

        ''' <summary>The hub's clients in the station's media engine group; rapid, in the group that also gets the positions.</summary>
        Private Function Group(rapid As Boolean) As Object
            ' Looked up on every event from GlobalHost; the group comes back as Object, so the
            ' client calls below are resolved by name at run time, and those names are what
            ' clients receive.
            Return GlobalHost.ConnectionManager.GetHubContext(Of THub).Clients.Group(MyriadCore6.Connections.SharedFn.GetMediaEngineGroupName(_StationId, rapid))
        End Function

        Private Sub Player_ActionEvent(sender As MediaPlayerBase, e As MediaPlayerState.PlayerEventArgs)
            ' Sent with the player's reference so clients can tell the players apart.
            Group(False).Action(sender.Reference, e)
        End Sub

        Private Sub Player_MediaItemChanged(sender As MediaPlayerBase, item As MediaItem)
            Group(False).MediaItemChanged(sender.Reference, item)
        End Sub

        Private Sub Player_ItemCued(sender As MediaPlayerBase, e As ItemCuedEventArgs)
            Group(False).ItemCued(sender.Reference, e)
        End Sub

        Private Sub Player_PositionLevelsChanged(sender As MediaPlayerBase, e As PositionLevelChangedEventArgs)
            ' Only position levels go to the rapid group; every other event goes to the plain
            ' group.
            Group(True).PositionLevelsChanged(sender.Reference, e)
        End Sub

        Private Sub Player_CurrentVolumeChanged(sender As MediaPlayerBase, volume As Single)
            Group(False).CurrentVolumeChanged(sender.Reference, volume)
        End Sub

        Private Sub Player_DefaultVolumeChanged(sender As MediaPlayerBase, volume As Single)
            Group(False).DefaultVolumeChanged(sender.Reference, volume)
        End Sub

        Private Sub Player_PositionNotification(sender As MediaPlayerBase, notification As SmoothStream6.AudioPlayer.PositionNotification)
            ' Position notifications go to the plain group, not the rapid one.
            Group(False).PositionNotification(sender.Reference, notification)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Setting the property to Nothing detaches all seven handlers.
            MediaPlayer = Nothing
        End Sub
    End Class
End Namespace
