Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>The small media players tile: the engine's players and the item each holds.</summary>
    Public Class MiniMediaPlayersView
        Inherits ViewTileBase
        Implements IViewTileEngine

        Public Property MediaEngine As MediaEngine Implements IViewTileEngine.MediaEngine
        Public Property PadMediaList As MediaList Implements IViewTileEngine.PadMediaList

        Protected Overrides Function GetDetails() As IEnumerable(Of String)
            ' With no engine set yet, the tile shows an empty list instead of throwing.
            If MediaEngine Is Nothing Then Return {}
            ' Each player gives one line: its key, Media ID and position; hh is the hours
            ' component only, so a position of a day or more shows without its days.
            Return MediaEngine.MediaPlayers.Players.Select(Function(p) $"{p.Key}: {p.Value.MediaId} {p.Value.Position:hh\:mm\:ss}")
        End Function
    End Class
End Namespace
