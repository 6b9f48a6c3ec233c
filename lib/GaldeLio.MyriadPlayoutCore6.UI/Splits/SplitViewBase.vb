Imports System.Xml.Linq
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.MyriadDatabaseCore6

Namespace GaldeLio.MyriadPlayoutCore6.UI.Splits
    ''' <summary>
    ''' A tile of one station's splits: the station it follows or is locked to, kept in the layout,
    ''' and a list of lines it shows, filled again by ShowDetails on the tile's thread.
    ''' </summary>
    Public MustInherit Class SplitViewBase
        Inherits UserControl
        Implements IViewTileStation

        Protected ReadOnly Lines As New ListBox

        Sub New()
            Content = Lines
        End Sub

        Public MustOverride ReadOnly Property TileTitle As String Implements IMyriadViewTile.TileTitle
        Public ReadOnly Property MetricsWatcher As ViewWatcher = New ViewWatcher(Me) Implements IMyriadViewTile.MetricsWatcher
        Public Property SharedSettings As SharedSettings Implements IMyriadViewTile.SharedSettings
        Public Property CurrentUser As MyriadUser Implements IViewTile.CurrentUser
        Public ReadOnly Property HasRibbon As Boolean Implements IViewTile.HasRibbon
        Public Property IsRibbonMinimised As Boolean Implements IViewTile.IsRibbonMinimised
        Public Property AttributesStationId As Integer Implements IViewTileStation.AttributesStationId

        Private _StationId As Integer = -1
        ''' <summary>The station shown: the locked station while the tile is locked to one.</summary>
        Public Property StationId As Integer Implements IViewTileStation.StationId
            Get
                Return If(LockToStationId >= 0, LockToStationId, _StationId)
            End Get
            Set(value As Integer)
                _StationId = value
            End Set
        End Property

        Public Property LockToStationId As Integer = -1 Implements IViewTileStation.LockToStationId

        Public Sub ProcessUserLoggingOut() Implements IMyriadViewTile.ProcessUserLoggingOut
        End Sub

        Public Sub StartTile() Implements IMyriadViewTile.StartTile
            RefreshDetails()
        End Sub

        Public Sub RestartTile() Implements IMyriadViewTile.RestartTile
            RefreshDetails()
        End Sub

        Public Sub StopTile(unloading As Boolean) Implements IMyriadViewTile.StopTile
        End Sub

        Public Function SetXml(x As XElement, layoutBasePath As String) As Boolean Implements IMyriadViewTile.SetXml
            If x Is Nothing Then Return False
            LockToStationId = XmlFn.ReadSettingFromXml(Of Integer)(x, "lockToStationId", -1)
            Return True
        End Function

        Public Function GetXml() As XElement Implements IMyriadViewTile.GetXml
            Dim x As New XElement("splitViewSettings")
            x.Add(XmlFn.ToXElement(LockToStationId, "lockToStationId"))
            Return x
        End Function

        ''' <summary>The lines to show for the station's splits.</summary>
        Protected MustOverride Function GetDetails() As IEnumerable(Of String)

        ''' <summary>Shows the details again, on the tile's thread.</summary>
        Protected Sub RefreshDetails()
            Dispatcher.BeginInvoke(Sub() Lines.ItemsSource = GetDetails.ToList)
        End Sub
    End Class
End Namespace
