Imports System.Windows.Controls
Imports System.Xml.Linq
Imports GaldeLio.Common6.Metrics

Namespace GaldeLio.MyriadDatabaseCore6.UI
    ''' <summary>
    ''' A tile of one station: the station it follows or is locked to (kept in the layout), the user
    ''' and settings the program hands it, and the lines it shows, filled again by RefreshDetails.
    ''' </summary>
    Public MustInherit Class ViewTileBase
        Inherits UserControl
        Implements IViewTileStation

        Protected ReadOnly Lines As New ListBox

        Sub New()
            Content = Lines
        End Sub

        Public Overridable ReadOnly Property TileTitle As String Implements IMyriadViewTile.TileTitle
            Get
                Return Me.GetType.Name
            End Get
        End Property

        Public ReadOnly Property MetricsWatcher As ViewWatcher = New ViewWatcher(Me) Implements IMyriadViewTile.MetricsWatcher
        Public Property SharedSettings As SharedSettings Implements IMyriadViewTile.SharedSettings
        Public Property CurrentUser As MyriadUser Implements IViewTile.CurrentUser
        Public Overridable ReadOnly Property HasRibbon As Boolean Implements IViewTile.HasRibbon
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
                RefreshDetails()
            End Set
        End Property

        <ViewTileLayoutSetting>
        Public Property LockToStationId As Integer = -1 Implements IViewTileStation.LockToStationId

        Public Overridable Sub ProcessUserLoggingOut() Implements IMyriadViewTile.ProcessUserLoggingOut
        End Sub

        Public Overridable Sub StartTile() Implements IMyriadViewTile.StartTile
            RefreshDetails()
        End Sub

        Public Overridable Sub RestartTile() Implements IMyriadViewTile.RestartTile
            RefreshDetails()
        End Sub

        Public Overridable Sub StopTile(unloading As Boolean) Implements IMyriadViewTile.StopTile
        End Sub

        Public Overridable Function SetXml(x As XElement, layoutBasePath As String) As Boolean Implements IMyriadViewTile.SetXml
            If x Is Nothing Then Return False
            LockToStationId = XmlFn.ReadSettingFromXml(Of Integer)(x, "lockToStationId", -1)
            Return True
        End Function

        Public Overridable Function GetXml() As XElement Implements IMyriadViewTile.GetXml
            Return New XElement("viewSettings", XmlFn.ToXElement(LockToStationId, "lockToStationId"))
        End Function

        ''' <summary>Shows the element docked at that side of the tile's lines.</summary>
        Protected Sub AddToTile(element As Windows.UIElement, side As Dock)
            Dim panel = TryCast(Content, DockPanel)
            If panel Is Nothing Then
                Content = Nothing
                panel = New DockPanel
                panel.Children.Add(Lines)
                Content = panel
            End If
            DockPanel.SetDock(element, side)
            panel.Children.Insert(0, element)
        End Sub

        ''' <summary>The lines the tile shows.</summary>
        Protected Overridable Function GetDetails() As IEnumerable(Of String)
            Return {TileTitle}
        End Function

        ''' <summary>Shows the details again, on the tile's thread.</summary>
        Public Sub RefreshDetails()
            Dispatcher.BeginInvoke(Sub() Lines.ItemsSource = GetDetails.ToList)
        End Sub
    End Class
End Namespace
