Namespace GaldeLio.MyriadMediaEngineCore6
    ''' <summary>A player has cued an item.</summary>
    Public Class ItemCuedEventArgs
        Inherits EventArgs

        Public Property MediaItem As MediaItem
    End Class

    ''' <summary>A player's position, as it plays.</summary>
    Public Class PositionLevelChangedEventArgs
        Inherits EventArgs

        Public Property Position As TimeSpan
    End Class

    ''' <summary>A player has moved to another item of its list.</summary>
    Public Class PlayerListItemChangedEventArgs
        Inherits MediaPlayerState.PlayerEventArgs

        Public Property ListIndex As Integer
    End Class
End Namespace
