Imports GaldeLio.MyriadPlayoutCore6.UI.AutoPlayer

Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>The auto player tile: the auto player view model, which follows the station opened last, and its player's tile.</summary>
    Public Class AutoPlayerView
        Inherits ViewTileBase

        Public ReadOnly Property PlayerView As New APPlayerView

        Sub New()
            AddToTile(PlayerView, Dock.Bottom)
        End Sub

        Private WithEvents _ViewModel As AutoPlayerViewModel
        Public Property ViewModel As AutoPlayerViewModel
            Get
                Return _ViewModel
            End Get
            Set(value As AutoPlayerViewModel)
                _ViewModel = value
                ShowPlayer()
            End Set
        End Property

        Private Sub ViewModel_PropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs) Handles _ViewModel.PropertyChanged
            ShowPlayer()
        End Sub

        ''' <summary>Shows the context's station and the first player of its auto player's engine.</summary>
        Private Sub ShowPlayer()
            PlayerView.Player = ViewModel?.Context?.AutoPlayerEngine?.MediaEngine?.MediaPlayers.Players.Values.FirstOrDefault
            RefreshDetails()
        End Sub

        Protected Overrides Function GetDetails() As IEnumerable(Of String)
            Dim context = ViewModel?.Context
            Return If(context Is Nothing, {}, {$"Station {context.StationId}"})
        End Function
    End Class
End Namespace
