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

        Public MustOverride Function GetProfileName() As StringResult
        Public MustOverride Function IsAuthenticated() As Boolean
        Protected MustOverride Function GetMyMediaEngine() As MediaEngine
        Protected MustOverride Function GetMyMediaPlayer(playerReference As Integer) As MediaPlayerBase
        Public MustOverride Function GetApplicationVersion() As Task(Of ObjectResult(Of ApplicationVersion))
        Public MustOverride Function MediaEngineStartEvents(rapidPositionUpdates As Boolean) As Task(Of BooleanResult)
        Public MustOverride Function MediaEngineStopEvents(rapidPositionUpdates As Boolean) As Task(Of BooleanResult)
        Public MustOverride Function GetMediaEngineEncodersStateAsync() As Task(Of ObjectResult(Of List(Of String)))
    End Class

    ''' <summary>
    ''' Passes a player's actions to the hub's clients in the station's media engine group, as
    ''' Action(playerReference, eventArgs).
    ''' </summary>
    Public Class MediaPlayerHost(Of THub As Hub)
        Implements IDisposable

        Private ReadOnly _StationId As Integer

        Public Sub New(stationId As Integer, player As MediaPlayerBase)
            _StationId = stationId
            MediaPlayer = player
        End Sub

        Private _MediaPlayer As MediaPlayerBase

        ''' <summary>The player whose actions are passed on; a new one (the engine was rebuilt) takes the old one's place.</summary>
        Public Property MediaPlayer As MediaPlayerBase
            Get
                Return _MediaPlayer
            End Get
            Set(value As MediaPlayerBase)
                If _MediaPlayer IsNot Nothing Then RemoveHandler _MediaPlayer.ActionEvent, AddressOf Player_ActionEvent
                _MediaPlayer = value
                If _MediaPlayer IsNot Nothing Then AddHandler _MediaPlayer.ActionEvent, AddressOf Player_ActionEvent
            End Set
        End Property

        Private Sub Player_ActionEvent(sender As MediaPlayerBase, e As MediaPlayerState.PlayerEventArgs)
            Dim clients As Object = GlobalHost.ConnectionManager.GetHubContext(Of THub).Clients.Group(MyriadCore6.Connections.SharedFn.GetMediaEngineGroupName(_StationId, False))
            clients.Action(sender.Reference, e)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            MediaPlayer = Nothing
        End Sub
    End Class
End Namespace
