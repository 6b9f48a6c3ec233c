Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>The media players' faders tile: the engine's players and their levels.</summary>
    Public Class MediaPlayersFadersView
        Inherits ViewTileBase
        Implements IViewTileEngine

        ''' <summary>
        ''' Set by the program through IViewTileEngine; while it is Nothing, GetDetails returns no
        ''' lines instead of failing.
        ''' </summary>
        Public Property MediaEngine As MediaEngine Implements IViewTileEngine.MediaEngine
        Public Property PadMediaList As MediaList Implements IViewTileEngine.PadMediaList

        Protected Overrides Function GetDetails() As IEnumerable(Of String)
            If MediaEngine Is Nothing Then Return {}
            ' Each player in the engine's players dictionary gives one line: its key, then its
            ' current volume, in the dictionary's enumeration order.
            Return MediaEngine.MediaPlayers.Players.Select(Function(p) $"{p.Key}: {p.Value.CurrentVolume}")
        End Function
    End Class
End Namespace
