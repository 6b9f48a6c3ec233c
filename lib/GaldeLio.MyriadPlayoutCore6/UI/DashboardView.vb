Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows.Controls
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.MyriadDatabaseCore6
Imports Prism.Commands

Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>An item of the dashboard: one of the engine's active items, flagged when it waits with nothing cued for it.</summary>
    Public Class QaeLogItemViewModel
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' The flag is worked out once, here, from the engine item: it is True only when the item
        ''' has not started (HasStarted = 0) and no player is attached, so a started item, or one
        ''' that already has a player, begins unflagged. It is written to the field, so no
        ''' PropertyChanged is raised.
        ''' </summary>
        Public Sub New(item As QaeBaseItem)
            Me.Item = item
            _HasException = item.HasStarted = 0 AndAlso item.Player Is Nothing
        End Sub

        ''' <summary>
        ''' Refresh matches view models to engine items by this reference (Is), so it must stay the
        ''' very object the engine holds.
        ''' </summary>
        Public ReadOnly Property Item As QaeBaseItem

        Private _HasException As Boolean
        Public Property HasException As Boolean
            Get
                Return _HasException
            End Get
            Set(value As Boolean)
                ' Setting the same value again returns here, so clearing an already cleared flag
                ' raises no second PropertyChanged.
                If _HasException = value Then Return
                _HasException = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(HasException)))
            End Set
        End Property

        ''' <summary>
        ''' Nothing sets the flag back to True, so once cleared it stays cleared for as long as
        ''' Refresh keeps reusing this view model.
        ''' </summary>
        Public ReadOnly Property ClearExceptionCommand As New DelegateCommand(Sub() HasException = False)

        Public Overrides Function ToString() As String
            ' The dashboard's ListBox has no item template, so this text is what each row shows,
            ' with "! " in front of a flagged item.
            Return If(HasException, "! ", "") & Item.ToString()
        End Function
    End Class

    ''' <summary>The dashboard's items, following the active items of the station's engine.</summary>
    Public Class DashboardViewModel
        ''' <summary>
        ''' The collection object is never replaced, only cleared and refilled, so the ItemsSource
        ''' that DashboardView sets once in its constructor stays bound to it.
        ''' </summary>
        Public ReadOnly Property ActiveItemsViewModels As New ObservableCollection(Of QaeLogItemViewModel)

        ''' <summary>
        ''' WithEvents moves the ListChanged handler with each assignment: the old item list loses
        ''' it, and setting Nothing leaves no list hooked.
        ''' </summary>
        Private WithEvents _ActiveItems As QaeItems

        Private _Qae As QnxtAudioEngine
        Public Property Qae As QnxtAudioEngine
            Get
                Return _Qae
            End Get
            Set(value As QnxtAudioEngine)
                _Qae = value
                ' A Nothing engine leaves no item list, and the Refresh that follows empties the
                ' dashboard. Refresh also runs when the same engine is set again.
                _ActiveItems = value?.ActiveItems
                Refresh()
            End Set
        End Property

        Private Sub _ActiveItems_ListChanged(sender As QaeItems, e As Specialized.NotifyCollectionChangedEventArgs) Handles _ActiveItems.ListChanged
            ' Refresh goes through Common6.DispatchService instead of running in this handler, so
            ' the collection bound to the ListBox is changed only there.
            Common6.DispatchService.Invoke(AddressOf Refresh)
        End Sub

        ''' <summary>Shows the engine's items again; an item still shown keeps its cleared flag.</summary>
        Private Sub Refresh()
            ' The view models shown now are copied before the clear, so an item still active can
            ' keep its view model, cleared flag included.
            Dim shown = ActiveItemsViewModels.ToList()
            ActiveItemsViewModels.Clear()
            For Each item In If(_ActiveItems?.GetAllItems(), New List(Of QaeBaseItem))
                ' For example, with A shown and cleared, and the engine now holding A and B, A's
                ' view model is reused unflagged, B gets a new one with its flag worked out
                ' afresh, and items the engine dropped vanish.
                ActiveItemsViewModels.Add(If(shown.FirstOrDefault(Function(vm) vm.Item Is item), New QaeLogItemViewModel(item)))
            Next
        End Sub
    End Class

    ''' <summary>The dashboard tile: the active items of its station's audio engine.</summary>
    Public Class DashboardView
        Inherits UserControl
        Implements IViewTileQae, IViewTileDatabase

        Public Sub New()
            ' ViewModel's initializer runs before this constructor body, so it is already set when
            ' the ListBox is bound.
            Content = New ListBox With {.ItemsSource = ViewModel.ActiveItemsViewModels}
        End Sub

        Public ReadOnly Property ViewModel As New DashboardViewModel

        Public Property Qae As QnxtAudioEngine Implements IViewTileQae.Qae
            Get
                Return ViewModel.Qae
            End Get
            Set(value As QnxtAudioEngine)
                ViewModel.Qae = value
            End Set
        End Property

        Public Property StationRecentInfo As StationRecentInformation Implements IViewTileQae.StationRecentInfo
        Public Property MyriadDatabase As MyriadDatabase Implements IViewTileDatabase.MyriadDatabase
        Public Property AppCallback As IAppCallback Implements IViewTileDatabase.AppCallback
        Public Property StationId As Integer Implements IViewTileStation.StationId
        Public Property LockToStationId As Integer = -1 Implements IViewTileStation.LockToStationId
        Public Property AttributesStationId As Integer Implements IViewTileStation.AttributesStationId
        Public Property CurrentUser As MyriadUser Implements IViewTile.CurrentUser
        Public Property SharedSettings As SharedSettings Implements IViewTile.SharedSettings
        Public ReadOnly Property HasRibbon As Boolean = False Implements IViewTile.HasRibbon
        Public Property IsRibbonMinimised As Boolean Implements IViewTile.IsRibbonMinimised
        Public ReadOnly Property TileTitle As String = "Dashboard" Implements IViewTile.TileTitle
        Public ReadOnly Property MetricsWatcher As ViewWatcher = New ViewWatcher(Me) Implements IViewTile.MetricsWatcher

        Public Sub ProcessUserLoggingOut() Implements IViewTile.ProcessUserLoggingOut
        End Sub

        Public Sub StartTile() Implements IViewTile.StartTile
        End Sub

        Public Sub RestartTile() Implements IViewTile.RestartTile
        End Sub

        Public Sub StopTile(unloading As Boolean) Implements IViewTile.StopTile
            ' Only an unloading stop drops the engine, which unhooks ListChanged and empties the
            ' list; any other stop leaves the dashboard following the engine.
            If unloading Then Qae = Nothing
        End Sub

        ''' <summary>Reads the station the tile is locked to (attribute lockToStationId).</summary>
        Public Function SetXml(x As XElement, layoutBasePath As String) As Boolean Implements IViewTile.SetXml
            Dim value = x?.Attribute("lockToStationId")?.Value
            ' A missing attribute, or no element, keeps the current value. CInt throws on text
            ' that is not a number, and the function returns True in every other case.
            If value IsNot Nothing Then LockToStationId = CInt(value)
            Return True
        End Function

        Public Function GetXml() As XElement Implements IViewTile.GetXml
            ' An unlocked tile writes -1, which SetXml reads back unchanged.
            Return New XElement("settings", New XAttribute("lockToStationId", LockToStationId))
        End Function
    End Class
End Namespace
