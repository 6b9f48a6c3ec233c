Imports System.ComponentModel
Imports System.Windows.Controls
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports Prism.Commands

Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>The media grid tile: the database's media items by Media ID, one of them selected.</summary>
    Public Class MediaGridView
        Inherits UserControl
        Implements IViewTileStation, IViewTileDatabase

        ''' <summary>The items shown and the selected one's Media ID.</summary>
        Public Class MediaGridItems
            Public Property Items As New List(Of MediaItem)
            Public Property SelectedMediaId As Integer
        End Class

        Private ReadOnly _Grid As New DataGrid With {.IsReadOnly = True, .AutoGenerateColumns = False, .SelectionMode = DataGridSelectionMode.Single}

        Public ReadOnly Property AllViewModelItems As New MediaGridItems
        Public Property TilePreferences As MediaGridTilePreferences
        Public Property Qae As QnxtAudioEngine
        Public Property StationRecentInfo As StationRecentInformation
        Public ReadOnly Property ScrollItemDownCommand As New DelegateCommand(Sub() SelectIndex(_Grid.SelectedIndex + 1))

        Public Property StationId As Integer Implements IViewTileStation.StationId
        Public Property LockToStationId As Integer = -1 Implements IViewTileStation.LockToStationId
        Public Property AttributesStationId As Integer Implements IViewTileStation.AttributesStationId
        Public Property MyriadDatabase As MyriadDatabase Implements IViewTileDatabase.MyriadDatabase
        Public Property AppCallback As IAppCallback Implements IViewTileDatabase.AppCallback
        Public Property CurrentUser As MyriadUser Implements IViewTile.CurrentUser
        Public Property SharedSettings As SharedSettings Implements IViewTile.SharedSettings
        Public ReadOnly Property HasRibbon As Boolean = False Implements IViewTile.HasRibbon
        Public Property IsRibbonMinimised As Boolean Implements IViewTile.IsRibbonMinimised
        Public ReadOnly Property TileTitle As String = "Media" Implements IViewTile.TileTitle
        Public ReadOnly Property MetricsWatcher As ViewWatcher = New ViewWatcher(Me) Implements IViewTile.MetricsWatcher

        Public Sub New()
            For Each column In {NameOf(MediaItem.MediaId), NameOf(MediaItem.Title), NameOf(MediaItem.ItemType), NameOf(MediaItem.TotalLength)}
                _Grid.Columns.Add(New DataGridTextColumn With {.Header = column, .Binding = New System.Windows.Data.Binding(column)})
            Next
            AddHandler _Grid.SelectionChanged, Sub() AllViewModelItems.SelectedMediaId = If(TryCast(_Grid.SelectedItem, MediaItem)?.MediaId, 0)
            Content = _Grid
        End Sub

        ''' <summary>Selects the item of that Media ID.</summary>
        Public Sub JumpToMediaId(mediaId As Integer)
            SelectIndex(AllViewModelItems.Items.FindIndex(Function(i) i.MediaId = mediaId))
        End Sub

        Private Sub SelectIndex(index As Integer)
            If index < 0 OrElse index >= AllViewModelItems.Items.Count Then Return
            _Grid.SelectedIndex = index
            _Grid.ScrollIntoView(_Grid.SelectedItem)
        End Sub

        Public Sub ProcessUserLoggingOut() Implements IViewTile.ProcessUserLoggingOut
        End Sub

        ''' <summary>Reads the database's media items.</summary>
        Public Async Sub StartTile() Implements IViewTile.StartTile
            If MyriadDatabase Is Nothing Then Return
            Dim items = Await MyriadDatabase.Media.ReadItemsRangeAsync(1, MyriadDatabase.MaxMediaId, StationId, 0, True, MyriadCore6.MediaItemAdditionalInfoEnum.None, MediaItemExtraInfoEnum.None, False)
            AllViewModelItems.Items = If(items?.ToList, New List(Of MediaItem))
            _Grid.ItemsSource = AllViewModelItems.Items
            If AllViewModelItems.SelectedMediaId > 0 Then JumpToMediaId(AllViewModelItems.SelectedMediaId)
        End Sub

        Public Sub RestartTile() Implements IViewTile.RestartTile
            StartTile()
        End Sub

        Public Sub StopTile(unloading As Boolean) Implements IViewTile.StopTile
        End Sub

        Public Function SetXml(x As XElement, layoutBasePath As String) As Boolean Implements IViewTile.SetXml
            Return True
        End Function

        Public Function GetXml() As XElement Implements IViewTile.GetXml
            Return New XElement("settings")
        End Function
    End Class

    ''' <summary>The media grid in a window of its own.</summary>
    Public Class MediaGridWindow
        Inherits System.Windows.Window

        Public ReadOnly Property MediaGridView As New MediaGridView

        Public Sub New()
            Title = "Media"
            Width = 800
            Height = 600
            Content = MediaGridView
            AddHandler Loaded, Sub() MediaGridView.StartTile()
        End Sub
    End Class
End Namespace
