Imports GaldeLio.MyriadPlayoutCore6.UI.AutoPlayer

Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>The auto player tile: the auto player view model, which follows the station opened last.</summary>
    Public Class AutoPlayerView
        Inherits ViewTileBase

        Private WithEvents _ViewModel As AutoPlayerViewModel
        Public Property ViewModel As AutoPlayerViewModel
            Get
                Return _ViewModel
            End Get
            Set(value As AutoPlayerViewModel)
                _ViewModel = value
                RefreshDetails()
            End Set
        End Property

        Private Sub ViewModel_PropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs) Handles _ViewModel.PropertyChanged
            RefreshDetails()
        End Sub

        Protected Overrides Function GetDetails() As IEnumerable(Of String)
            Dim context = ViewModel?.Context
            Return If(context Is Nothing, {}, {$"Station {context.StationId}"})
        End Function
    End Class
End Namespace
