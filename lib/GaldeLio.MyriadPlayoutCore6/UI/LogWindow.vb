Imports System.Windows
Imports System.Windows.Controls
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>The players tile: the engine's players and what each holds.</summary>
    Public Class MediaPlayersView
        Inherits UserControl
        Implements IViewTileEngine

        Private ReadOnly _Grid As New DataGrid With {.IsReadOnly = True}

        Public Property MediaEngine As MediaEngine Implements IViewTileEngine.MediaEngine
        Public Property PadMediaList As MediaList Implements IViewTileEngine.PadMediaList
        Public Property CurrentUser As MyriadUser Implements IViewTile.CurrentUser
        Public Property SharedSettings As SharedSettings Implements IViewTile.SharedSettings
        Public ReadOnly Property HasRibbon As Boolean = False Implements IViewTile.HasRibbon
        Public Property IsRibbonMinimised As Boolean Implements IViewTile.IsRibbonMinimised
        Public ReadOnly Property TileTitle As String = "Players" Implements IViewTile.TileTitle
        Public ReadOnly Property MetricsWatcher As ViewWatcher = New ViewWatcher(Me) Implements IViewTile.MetricsWatcher

        Public Sub New()
            Content = _Grid
        End Sub

        Public Sub ProcessUserLoggingOut() Implements IViewTile.ProcessUserLoggingOut
        End Sub

        Public Sub StartTile() Implements IViewTile.StartTile
            _Grid.ItemsSource = MediaEngine?.MediaPlayers
        End Sub

        Public Sub RestartTile() Implements IViewTile.RestartTile
            StartTile()
        End Sub

        Public Sub StopTile(unloading As Boolean) Implements IViewTile.StopTile
            _Grid.ItemsSource = Nothing
        End Sub

        Public Function SetXml(x As XElement, layoutBasePath As String) As Boolean Implements IViewTile.SetXml
            Return True
        End Function

        Public Function GetXml() As XElement Implements IViewTile.GetXml
            Return New XElement("settings")
        End Function
    End Class

    ''' <summary>A station's log in a window of its own, with the engine's players under it.</summary>
    Public Class LogWindow
        Inherits Window

        Public ReadOnly Property LogView As New LogView
        Public ReadOnly Property MediaPlayersView As New MediaPlayersView
        Public ReadOnly Property Preferences As LogWindowPreferences

        ''' <summary>The log of the station (locked to it when asked); the window keeps its place in the preferences when it closes.</summary>
        Public Sub New(database As MyriadDatabase, stationId As Integer, lockToStation As Boolean, singleStationEnabled As Boolean, preferences As LogWindowPreferences)
            Title = $"Log - {database?.GetStationInfo(stationId)?.StationName}"
            Width = 900
            Height = 700
            Me.Preferences = preferences
            LogView.StationId = stationId
            If lockToStation Then LogView.LockToStationId = stationId
            Dim panel As New DockPanel
            DockPanel.SetDock(MediaPlayersView, Dock.Bottom)
            panel.Children.Add(MediaPlayersView)
            panel.Children.Add(LogView)
            Content = panel
            AddHandler Loaded, Sub()
                                   LogView.StartTile()
                                   MediaPlayersView.StartTile()
                               End Sub
            AddHandler Closing, Sub() If Me.Preferences IsNot Nothing Then Me.Preferences.LastPosition = New Rect(Left, Top, Width, Height)
        End Sub
    End Class
End Namespace
