' Lists one line per player of the assigned engine and redraws it whenever any of those players
' raises ActionEvent; the MediaEngine setter moves that event hookup from the old engine's players
' to the new one's.
Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>The media deck tile: the media the engine's decks (its players) hold, shown again as a player acts.</summary>
    Public Class MediaDeckView
        Inherits ViewTileBase
        Implements IViewTileEngine

        Public Property PadMediaList As MediaList Implements IViewTileEngine.PadMediaList

        Private _MediaEngine As MediaEngine
        Public Property MediaEngine As MediaEngine Implements IViewTileEngine.MediaEngine
            Get
                Return _MediaEngine
            End Get
            Set(value As MediaEngine)
                ' The previous engine's players are unhooked first, so a replaced engine no longer
                ' refreshes this tile; the If with an empty sequence covers a null engine.
                For Each player In If(_MediaEngine?.MediaPlayers.Players.Values, Enumerable.Empty(Of MediaPlayerBase))
                    RemoveHandler player.ActionEvent, AddressOf Player_ActionEvent
                Next
                _MediaEngine = value
                For Each player In If(value?.MediaPlayers.Players.Values, Enumerable.Empty(Of MediaPlayerBase))
                    AddHandler player.ActionEvent, AddressOf Player_ActionEvent
                Next
                RefreshDetails()
            End Set
        End Property

        Private Sub Player_ActionEvent(sender As MediaPlayerBase, e As MediaPlayerState.PlayerEventArgs)
            RefreshDetails()
        End Sub

        Protected Overrides Function GetDetails() As IEnumerable(Of String)
            If MediaEngine Is Nothing Then Return {}
            ' Example: player 2 holding a 3 min 5 s item reads "2: Title  00:03:05  Status"; an
            ' empty player still shows its key and status.
            Return MediaEngine.MediaPlayers.Players.Select(Function(p) $"{p.Key}: {p.Value.State.MediaItem?.Title}  {p.Value.State.MediaItem?.TotalLength:hh\:mm\:ss}  {p.Value.State.Status}")
        End Function
    End Class
End Namespace
