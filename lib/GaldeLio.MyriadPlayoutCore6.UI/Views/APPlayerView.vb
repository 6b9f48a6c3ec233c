Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>The auto player's player tile: the item the auto player's player holds and its state, shown again as the player acts.</summary>
    Public Class APPlayerView
        Inherits ViewTileBase

        Private WithEvents _Player As MediaPlayerBase
        Public Property Player As MediaPlayerBase
            Get
                Return _Player
            End Get
            Set(value As MediaPlayerBase)
                _Player = value
                RefreshDetails()
            End Set
        End Property

        Private Sub Player_ActionEvent(sender As MediaPlayerBase, e As MediaPlayerState.PlayerEventArgs) Handles _Player.ActionEvent
            RefreshDetails()
        End Sub

        Protected Overrides Function GetDetails() As IEnumerable(Of String)
            If Player Is Nothing Then Return {}
            Return {$"{Player.State.MediaItem?.Title}  {Player.State.MediaItem?.TotalLength:hh\:mm\:ss}  {Player.State.Status}"}
        End Function
    End Class
End Namespace
