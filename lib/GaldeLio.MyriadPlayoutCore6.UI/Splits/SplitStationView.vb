Imports GaldeLio.MyriadDatabaseCore6.AdvertBreaks
Imports GaldeLio.MyriadPlayoutCore6.Connections.MyriadNetwork
Imports GaldeLio.MyriadPlayoutCore6.Splits

Namespace GaldeLio.MyriadPlayoutCore6.UI.Splits
    ''' <summary>The split station tile: the advert breaks its split player knows, and the one that plays.</summary>
    Public Class SplitStationView
        Inherits SplitViewBase
        Implements IViewTileSplitStation

        Public Overrides ReadOnly Property TileTitle As String = "Split Station"

        ''' <summary>
        ''' Only this WithEvents field receives the handled events, and the setter fills it by
        ''' TryCast. A player that is not a LocalSplitPlayer leaves it Nothing, so the tile shows
        ''' "No split player" and follows no events, although SplitPlayer still returns that player.
        ''' </summary>
        Private WithEvents _Player As LocalSplitPlayer
        Private _SplitPlayer As SplitPlayerBase
        Public Property SplitPlayer As SplitPlayerBase Implements IViewTileSplitStation.SplitPlayer
            Get
                Return _SplitPlayer
            End Get
            Set(value As SplitPlayerBase)
                _SplitPlayer = value
                ' Reassigning the WithEvents field moves both handlers from the old player to the
                ' new one.
                _Player = TryCast(value, LocalSplitPlayer)
                RefreshDetails()
            End Set
        End Property

        Private Sub Player_SplitBreakInformationUpdated(sender As SplitPlayerBase, breaks As List(Of AdvertBreak)) Handles _Player.SplitBreakInformationUpdated
            RefreshDetails()
        End Sub

        Private Sub Player_SplitAdvertBreakNotification(sender As SplitPlayerBase, e As SplitBreakNotificationEventArgs) Handles _Player.SplitAdvertBreakNotification
            RefreshDetails()
        End Sub

        Protected Overrides Function GetDetails() As IEnumerable(Of String)
            If _Player Is Nothing Then Return {"No split player"}
            ' The playing break is found by exact equality with ReferenceDateTimeUtc, and its line
            ' is prefixed with "> ".
            Dim current = _Player.CurrentAdvertBreakDateTimeUtc
            ' Breaks are sorted by reference time. Each line shows the local start, the item count
            ' and the duration, for example "> 14:00:00  5 items  00:03:30".
            Return From b In _Player.GetAdvertBreaks Order By b.ReferenceDateTimeUtc
                   Select $"{If(b.ReferenceDateTimeUtc = current, "> ", "")}{b.ReferenceDateTimeUtc.ToLocalTime:HH:mm:ss}  {b.Items.Count} items  {b.Duration:hh\:mm\:ss}"
        End Function
    End Class
End Namespace
