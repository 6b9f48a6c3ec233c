Namespace GaldeLio.MyriadMediaEngineCore6
    ''' <summary>A player's state in brief, as sent to clients.</summary>
    Public Class MediaPlayerSummaryState
        Public Property Reference As Integer
        Public Property Status As MediaPlayerState.StatusEnum
        Public Property MediaItem As MediaItem
        Public Property Position As TimeSpan
        Public Property CurrentVolume As Single
        Public Property DefaultVolume As Single

        ''' <summary>
        ''' Leaves every value at its default; the other constructor fills them from a player.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>The player's state now.</summary>
        Public Sub New(player As MediaPlayerBase)
            ReadFromPlayer(player)
        End Sub

        ''' <summary>
        ''' Takes the player's values as they are at the call. The instance doesn't follow later
        ''' changes, but it can be called again to refresh it.
        ''' </summary>
        Public Sub ReadFromPlayer(player As MediaPlayerBase)
            Reference = player.Reference
            Status = player.State.Status
            MediaItem = player.State.MediaItem
            ' This reads the MediaItem set on the line above, so it must come after it. With no
            ' item loaded, Position is zero whatever player.Position returns.
            Position = If(MediaItem Is Nothing, TimeSpan.Zero, player.Position)
            CurrentVolume = player.CurrentVolume
            DefaultVolume = player.DefaultVolume
        End Sub
    End Class
End Namespace
