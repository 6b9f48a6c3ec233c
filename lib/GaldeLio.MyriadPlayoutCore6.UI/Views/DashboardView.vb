Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>The dashboard tile: the station's audio engine items at a glance.</summary>
    Public Class DashboardView
        Inherits ViewTileBase
        Implements IViewTileQae, IViewTileDatabase

        Private WithEvents _Qae As QnxtAudioEngine
        Public Property Qae As QnxtAudioEngine Implements IViewTileQae.Qae
            Get
                Return _Qae
            End Get
            Set(value As QnxtAudioEngine)
                _Qae = value
                UpdateItems()
            End Set
        End Property

        Public Property StationRecentInfo As StationRecentInformation Implements IViewTileQae.StationRecentInfo
        Public Property MyriadDatabase As MyriadDatabase Implements IViewTileDatabase.MyriadDatabase
        Public Property AppCallback As IAppCallback Implements IViewTileDatabase.AppCallback
        Public ReadOnly Property ViewModel As New QaeViewModel

        Private Sub UpdateItems() Handles _Qae.ActiveItemPromotedEvent, _Qae.ItemCompletedEvent, _Qae.ActiveItemLogItemUpdatedEvent
            ViewModel.Update(_Qae)
            RefreshDetails()
        End Sub

        Protected Overrides Function GetDetails() As IEnumerable(Of String)
            Return ViewModel.ActiveItemsViewModels.Select(Function(v, n) $"{n + 1}. {v.Item.LogItem?.ItemTitle}{If(v.ExceptionMessage Is Nothing, "", "  ! " & v.ExceptionMessage)}")
        End Function
    End Class
End Namespace
