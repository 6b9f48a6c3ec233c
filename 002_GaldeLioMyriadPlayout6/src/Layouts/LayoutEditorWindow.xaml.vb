' Lets the user edit screen layouts. A tree of screens, containers and tiles sits beside a
' property grid and a set of buttons that add, remove and reorder those nodes, and file commands
' create, import, save, rename, delete and reload layout files. Selecting a tree node walks up the
' tree to set SelectedTile, SelectedContainer and SelectedScreen together, and those setters move
' a red outline adorner onto the matching live views. Add and remove handlers first check the
' current selection, then change the model collections and call the LayoutManager to apply the
' change to the running windows. They then reselect the affected node by path so the selection
' properties follow. File commands write or move layout files, reload the layout list and select
' the affected layout, while grid lines are shown on each main window panel that is a Grid for as
' long as the window is open.
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.Common6.UI
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6.UI
Imports GaldeLio.MyriadPlayoutCore6.UI
Imports Microsoft.Win32
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Controls
Imports PlayoutCoreResources = GaldeLio.MyriadPlayout6.My.Resources

Namespace Layouts
''' <summary>
''' Raises PropertyChanged from its selection and display properties. Every setter below uses the
''' same test: it assigns and notifies when the stored value is Nothing or does not Equal the new
''' one, so assigning an equal object is a no-op, while assigning Nothing over Nothing still
''' notifies.
''' </summary>
Public Class LayoutEditorWindow : Implements System.ComponentModel.INotifyPropertyChanged

      ''' <summary>
      ''' Bound to this window and used only to record a named event after each file command
      ''' completes its confirmation path.
      ''' </summary>
      Private ReadOnly _WindowWatcher As New WindowWatcher(Me)

      Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
      ''' <summary>
      ''' Callers pass the property name as a literal string, so a renamed property must also have
      ''' its string updated or observers of the old name stop refreshing.
      ''' </summary>
      Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propName))
      End Sub

      ''' <summary>
      ''' Declared WithEvents so _LayoutManager_PropertyChanged follows whichever manager is
      ''' assigned; replacing the manager detaches the handler from the old one and attaches it to
      ''' the new one.
      ''' </summary>
      Private WithEvents _LayoutManager As LayoutManager
      Public Property LayoutManager As LayoutManager
            Get
                  Return _LayoutManager
            End Get
            Set(ByVal value As LayoutManager)
                  ' Reassigning the same manager is skipped, so the tree is not reset and the
                  ' current selection survives.
                  If _LayoutManager Is Nothing OrElse Not _LayoutManager.Equals(value) Then
                        _LayoutManager = value
                        NotifyPropertyChanged("LayoutManager")
                        ' A layout pass runs before the root item is selected so the tree reflects
                        ' the new manager first; selecting the root then passes through
                        ' LayoutTreeView_SelectionChanged, which clears the tile, container and
                        ' screen selection because the root is none of those.
                        LayoutTreeView.UpdateLayout()

                        Me.RootTreeViewItem.IsSelected = True
                  End If

            End Set
      End Property

      ''' <summary>
      ''' Reacts only to a change of active layout; other manager property changes leave the tree
      ''' selection alone.
      ''' </summary>
      Private Sub _LayoutManager_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Handles _LayoutManager.PropertyChanged
            Select Case e.PropertyName
                  Case NameOf(LayoutManager.ActiveLayout), NameOf(LayoutManager.ActiveLayoutInfo)
                        ' Deselecting before reselecting makes sure the root's IsSelected actually
                        ' changes when it was already selected, so the selection handler runs
                        ' again and the old layout's tile, container and screen are dropped.
                        Me.RootTreeViewItem.IsSelected = False
                        Me.RootTreeViewItem.IsSelected = True
            End Select
      End Sub


      ''' <summary>
      ''' Turns the selected tree node into the three typed selections by walking up the tree.
      ''' Selecting a tile under a container under a screen gives SelectedTile = tile, then the
      ''' parent item's DataContext becomes the container and its parent the screen item, so all
      ''' three are set. Selecting a container leaves the tile Nothing and sets container and
      ''' screen, selecting a screen sets only the screen, and the root or anything else clears all
      ''' three.
      ''' </summary>
      Private Sub LayoutTreeView_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs) Handles LayoutTreeView.SelectionChanged
            ' The selected item can be the RadTreeViewItem itself or the bound data object; in the
            ' first case the data object is taken from its DataContext so both cases yield a model
            ' node.
            If LayoutTreeView.SelectedItem IsNot Nothing AndAlso TypeOf LayoutTreeView.SelectedItem Is Telerik.Windows.Controls.RadTreeViewItem Then
                  SelectedLayoutNode = CType(LayoutTreeView.SelectedItem, Telerik.Windows.Controls.RadTreeViewItem).DataContext
            Else
                  SelectedLayoutNode = LayoutTreeView.SelectedItem
            End If

            Dim node As Object = SelectedLayoutNode
            ' The container of the selection is read separately because the parent chain is walked
            ' through tree items, not through the model.
            Dim nodeContainer As Telerik.Windows.Controls.RadTreeViewItem = LayoutTreeView.SelectedContainer
            Dim nodeContainerParent As Telerik.Windows.Controls.RadTreeViewItem = nodeContainer?.ParentItem

            ' A tile's tree item is expected to have a parent item whose DataContext is its
            ' container; the parent is dereferenced without a Nothing check.
            If TypeOf node Is Tile Then
                  Me.SelectedTile = CType(node, Tile)
                  ' After this step node holds the tile's container and nodeContainerParent moves
                  ' up to the screen's tree item, so the Container test below picks up the parent.
                  node = nodeContainerParent.DataContext
                  nodeContainerParent = nodeContainerParent.ParentItem
            Else
                  Me.SelectedTile = Nothing
            End If

            ' Entered either for a directly selected container or for the container reached from a
            ' tile; in both cases the next step up is the screen.
            If TypeOf node Is Container Then
                  Me.SelectedContainer = CType(node, Container)
                  node = nodeContainerParent.DataContext
                  nodeContainerParent = nodeContainerParent.ParentItem
            Else
                  Me.SelectedContainer = Nothing
            End If

            ' Reached with the screen from either walk, or with a directly selected screen; any
            ' other node type clears SelectedScreen.
            If TypeOf node Is LayoutScreen Then
                  Me.SelectedScreen = CType(node, LayoutScreen)
            Else
                  Me.SelectedScreen = Nothing
            End If
      End Sub

      Private _SelectedLayoutNode As Object
      ''' <summary>
      ''' The raw selected tree node, which may be a Layout, screen, container or tile. Setting it
      ''' also pushes the same object to PropertyGridDisplayItem, so the two stay equal unless
      ''' PropertyGridDisplayItem is set on its own.
      ''' </summary>
      Public Property SelectedLayoutNode As Object
            Get
                  Return _SelectedLayoutNode
            End Get
            Set(value As Object)
                  If _SelectedLayoutNode Is Nothing OrElse Not _SelectedLayoutNode.Equals(value) Then
                        _SelectedLayoutNode = value
                        ' Updated before this property's own notification, so observers of
                        ' SelectedLayoutNode already see the new display item.
                        Me.PropertyGridDisplayItem = value
                        NotifyPropertyChanged("SelectedLayoutNode")
                  End If
            End Set
      End Property

      Private _PropertyGridDisplayItem As Object
      ''' <summary>
      ''' Holds the object handed on from SelectedLayoutNode; RemoveScreenButton_Click clears it
      ''' explicitly after a screen is removed.
      ''' </summary>
      Public Property PropertyGridDisplayItem As Object
            Get
                  Return _PropertyGridDisplayItem
            End Get
            Set(value As Object)
                  If _PropertyGridDisplayItem Is Nothing OrElse Not _PropertyGridDisplayItem.Equals(value) Then
                        _PropertyGridDisplayItem = value
                        NotifyPropertyChanged("PropertyGridDisplayItem")
                  End If
            End Set
      End Property

      Private _SelectedScreen As LayoutScreen
      Public Property SelectedScreen As LayoutScreen
            Get
                  Return _SelectedScreen
            End Get
            Set(value As LayoutScreen)
                  If _SelectedScreen Is Nothing OrElse Not _SelectedScreen.Equals(value) Then
                        _SelectedScreen = value
                        NotifyPropertyChanged("SelectedScreen")
                  End If
            End Set
      End Property

      ''' <summary>
      ''' The container chosen in the tree; its live view carries the red outline while it is
      ''' selected.
      ''' </summary>
      Private _SelectedContainer As Container
      Public Property SelectedContainer As Container
            Get
                  Return _SelectedContainer
            End Get
            Set(value As Container)
                  If _SelectedContainer Is Nothing OrElse Not _SelectedContainer.Equals(value) Then
                        ' The outline is removed from the old view before the field is
                        ' overwritten, since afterwards no reference to the old container is left;
                        ' if the order were swapped the old view would keep its outline.
                        If _SelectedContainer?.View IsNot Nothing Then AdornerHelper.RemoveRedOutlineAdorner(_SelectedContainer.View)
                        _SelectedContainer = value
                        ' A container whose View is Nothing, for example on a screen with no
                        ' window, is selected without any outline.
                        If _SelectedContainer?.View IsNot Nothing Then AdornerHelper.AddRedOutlineAdorner(_SelectedContainer.View)
                        NotifyPropertyChanged("SelectedContainer")
                  End If
            End Set
      End Property

      Private _SelectedTile As Tile
      ''' <summary>
      ''' Setting the tile also moves SelectedViewTile to its live view, so both outline and tab
      ''' selection follow a tile change; a tile with no View clears SelectedViewTile.
      ''' </summary>
      Public Property SelectedTile As Tile
            Get
                  Return _SelectedTile
            End Get
            Set(value As Tile)
                  If _SelectedTile Is Nothing OrElse Not _SelectedTile.Equals(value) Then
                        _SelectedTile = value
                        ' Runs before this property's notification, so SelectedTile observers see
                        ' the matching view already set.
                        Me.SelectedViewTile = _SelectedTile?.View
                        NotifyPropertyChanged("SelectedTile")
                  End If
            End Set
      End Property

      Private _SelectedViewTile As IViewTile
      ''' <summary>
      ''' The live view of the selected tile; the outline is moved from the previous view to this
      ''' one in the same remove-then-add order as SelectedContainer.
      ''' </summary>
      Public Property SelectedViewTile As IViewTile
            Get
                  Return _SelectedViewTile
            End Get
            Set(value As IViewTile)
                  If _SelectedViewTile Is Nothing OrElse Not _SelectedViewTile.Equals(value) Then
                        If _SelectedViewTile IsNot Nothing Then AdornerHelper.RemoveRedOutlineAdorner(_SelectedViewTile)
                        _SelectedViewTile = value
                        If _SelectedViewTile IsNot Nothing Then AdornerHelper.AddRedOutlineAdorner(_SelectedViewTile)
                        Try
                              ' When the tile is shown inside a tab, its tab is selected so the
                              ' outlined view is brought to the front. Any exception from this
                              ' step is caught so the view change still completes and notifies.
                              If TypeOf Me.SelectedTile?.ViewHolder Is Telerik.Windows.Controls.RadTabItem Then DirectCast(Me.SelectedTile.ViewHolder, Telerik.Windows.Controls.RadTabItem).IsSelected = True

                        Catch ex As Exception

                        End Try

                        NotifyPropertyChanged("SelectedViewTile")
                  End If
            End Set
      End Property

      ''' <summary>
      ''' Source property names always shown in the property grid; currently empty.
      ''' </summary>
      Private ReadOnly _AlwaysShowProperties As New List(Of String)
      ''' <summary>
      ''' Names that are shown together with every nested property under them, matched by the
      ''' "Name." prefix in the generated path.
      ''' </summary>
      Private ReadOnly _AlwaysShowPropertiesAndChildren As New List(Of String) From {"HardwareLineAddress"}
      Private Sub PropertyGrid_AutoGeneratingPropertyDefinition(ByVal sender As Object, ByVal e As Telerik.Windows.Controls.Data.PropertyGrid.AutoGeneratingPropertyDefinitionEventArgs) Handles PropertyGrid.AutoGeneratingPropertyDefinition
            If Not _AlwaysShowProperties.Contains(e.PropertyDefinition.SourceProperty.Name) AndAlso
                        Not _AlwaysShowPropertiesAndChildren.Contains(e.PropertyDefinition.SourceProperty.Name) AndAlso
                        Not _AlwaysShowPropertiesAndChildren.Any(Function(s) e.PropertyDefinition.AutoGeneratedPath.Contains(s & ".")) AndAlso
                        Not e.PropertyDefinition.PropertyDescriptor.Attributes.OfType(Of ViewTileLayoutSetting).Any Then

                  e.Cancel = True
                  Exit Sub
            End If

            ' RibbonIsMinimised is only offered for the listed tile types, compared against the
            ' Type string of the tile currently selected in the tree.
            If e.PropertyDefinition.SourceProperty.Name = NameOf(Tile.RibbonIsMinimised) AndAlso Not New String() {"MediaLibraryView", "MediaGridView", "PadView", "FavouritesSetView", "LogView", "AutoPlayerView", "QuickRecorderView"}.Contains(SelectedTile.Type) Then
                  e.Cancel = True
                  Exit Sub
            End If

            ' Friendly labels are applied only when no label was supplied elsewhere: the display
            ' name is replaced only while it still equals the raw property name, and the
            ' description only while it is blank.
            Select Case e.PropertyDefinition.SourceProperty.Name
                  Case NameOf(IViewTileStation.LockToStationId)
                        If e.PropertyDefinition.DisplayName = NameOf(IViewTileStation.LockToStationId) Then
                              e.PropertyDefinition.DisplayName = PlayoutCoreResources.PlayoutStringResources.LockToSpecificStationIdText
                        End If
                        If String.IsNullOrWhiteSpace(e.PropertyDefinition.Description) Then
                              e.PropertyDefinition.Description = PlayoutCoreResources.PlayoutStringResources.LocksTileToOnlyShowContentFromSpecificStationText
                        End If

                  Case NameOf(SmartInfoView.SmartInfoEngineId)
                        If e.PropertyDefinition.DisplayName = NameOf(SmartInfoView.SmartInfoEngineId) Then
                              e.PropertyDefinition.DisplayName = "SmartInfo Engine Id"
                        End If
                        If String.IsNullOrWhiteSpace(e.PropertyDefinition.Description) Then
                              e.PropertyDefinition.Description = PlayoutCoreResources.PlayoutStringResources.UsedYouHaveMultipleSmartinfoDisplaysText
                        End If


            End Select

            ' configure items we wish to be expanded by default 
            Dim isExpanded As Boolean = False
            ' Matched against both the source name and the display name, which is why
            ' "SmartDisplay Settings" (with a space) can match a display label; every other
            ' definition is explicitly set collapsed.
            Dim expandedByDefault As New List(Of String) From {"View", "Position", "AudioMonitorSettings", "SmartDisplay Settings"}
            If expandedByDefault.Contains(e.PropertyDefinition.SourceProperty.Name) OrElse
                        expandedByDefault.Contains(e.PropertyDefinition.DisplayName) Then
                  isExpanded = True
            End If
            e.PropertyDefinition.IsExpanded = isExpanded
      End Sub

      ''' <summary>
      ''' Reapplies layout values when grid fields enter or leave the selection. Items are typed
      ''' Object, so Instance and SourceProperty are resolved late at run time; Union drops an item
      ''' that appears in both lists so it is handled once. Each item has its own Try, so a failing
      ''' item does not stop the rest of the loop.
      ''' </summary>
      Private Sub PropertyGrid_SelectionChanged(sender As Object, e As Telerik.Windows.Controls.SelectionChangeEventArgs) Handles PropertyGrid.SelectionChanged
            For Each item As Object In e.AddedItems.Union(e.RemovedItems)
                  Try
                        If TypeOf item.Instance Is Layout Then
                              Dim editedLayout As Layout = CType(item.Instance, Layout)
                              Select Case item.SourceProperty.Name
                                    Case NameOf(Layout.BackgroundColor)
                                    Case NameOf(Layout.Margin)
                              End Select

                        End If

                        If TypeOf item.Instance Is LayoutScreen Then
                              Dim screen As LayoutScreen = CType(item.Instance, LayoutScreen)
                              ' A screen's grid is only rebuilt when its View is a Grid; screens
                              ' with another panel type or no view are skipped.
                              If (item.SourceProperty.Name = NameOf(LayoutScreen.TotalColumns) OrElse item.SourceProperty.Name = NameOf(LayoutScreen.TotalRows)) AndAlso TypeOf screen.View Is Grid Then
                                    Me.LayoutManager.SetupScreenGridSize(CType(screen.View, Grid), screen)
                              End If
                        End If

                        ' The selected instance is the position object itself, so the container to
                        ' reposition is taken from SelectedContainer; with no container selected
                        ' nothing is moved.
                        If TypeOf item.Instance Is ContainerPosition AndAlso SelectedContainer IsNot Nothing Then
                              Me.LayoutManager.SetContainerPosition(SelectedContainer)
                        End If
                  Catch ex As Exception

                  End Try
            Next
      End Sub

      ''' <summary>
      ''' Applies a committed property edit to the live windows. Layout edits fan out to every
      ''' screen or container view, screen row or column edits rebuild that screen's grid, and
      ''' position edits move the selected container. Any exception ends the update for this edit
      ''' without reaching the user.
      ''' </summary>
      Private Sub PropertyGrid_EditEnded(sender As Object, e As Telerik.Windows.Controls.Data.PropertyGrid.PropertyGridEditEndedEventArgs) Handles PropertyGrid.EditEnded
            Try

                  If TypeOf e.EditedPropertyDefinition.Instance Is Layout Then
                        Dim l As Layout = CType(e.EditedPropertyDefinition.Instance, Layout)
                        Select Case e.EditedPropertyDefinition.SourceProperty.Name
                              ' Each screen's view gets a new SolidColorBrush built from the
                              ' layout's BackgroundColor; the Screens collection is copied to a
                              ' List first because ForEach is a List method.
                              Case NameOf(Layout.BackgroundColor) : l.Screens.ToList.ForEach(Sub(s) s.View.Background = New System.Windows.Media.SolidColorBrush(l.BackgroundColor))
                              ' The layout margin is pushed to every container view on every
                              ' screen, so one edit restyles all containers at once.
                              Case NameOf(Layout.Margin) : l.Screens.ToList.ForEach(Sub(s) s.Containers.ToList.ForEach(Sub(cont) cont.View.Margin = l.Margin))
                        End Select

                  End If


                  If TypeOf e.EditedPropertyDefinition.Instance Is LayoutScreen Then
                        Dim screen As LayoutScreen = CType(e.EditedPropertyDefinition.Instance, LayoutScreen)
                        Select Case e.EditedPropertyDefinition.SourceProperty.Name
                              ' Changing either dimension rebuilds the grid from the screen's
                              ' current TotalColumns and TotalRows together.
                              Case NameOf(LayoutScreen.TotalColumns), NameOf(LayoutScreen.TotalRows)
                                    If TypeOf screen.View Is Grid Then
                                          Me.LayoutManager.SetupScreenGridSize(CType(screen.View, Grid), screen)
                                    End If
                        End Select
                  End If

                  ' Same rule as in PropertyGrid_SelectionChanged: the position's owner is taken
                  ' to be SelectedContainer.
                  If TypeOf e.EditedPropertyDefinition.Instance Is ContainerPosition AndAlso SelectedContainer IsNot Nothing Then
                        Me.LayoutManager.SetContainerPosition(SelectedContainer)
                  End If

            Catch ex As Exception

            End Try
      End Sub

      Private _AvailableTimeZoneIds As List(Of TimeZoneInfo)
      ''' <summary>
      ''' Built on first read from the system time zone list and then reused for the life of the
      ''' window, so later reads return the same list instance.
      ''' </summary>
      Public ReadOnly Property AvailableTimeZoneIds As List(Of TimeZoneInfo)
            Get
                  If _AvailableTimeZoneIds Is Nothing Then
                        _AvailableTimeZoneIds = TimeZoneInfo.GetSystemTimeZones().ToList
                  End If
                  Return _AvailableTimeZoneIds
            End Get
      End Property

      ''' <summary>
      ''' Collects tile view types from the executing assembly and each assembly it references
      ''' directly, removes three listed types, then sorts by Name and drops duplicates. An assembly
      ''' that fails to load or whose types cannot all be loaded raises an exception from
      ''' Assembly.Load or GetTypes to the caller.
      ''' </summary>
      Public Function FindViewTileTypes() As List(Of Type)
            Dim result As New List(Of Type)
            Dim executingAssembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly
            FindTypesInAssembly(executingAssembly, result)
            ' ToArray loads every referenced assembly before any of them is scanned; only direct
            ' references are followed, not references of references.
            For Each a In executingAssembly.GetReferencedAssemblies.Select(Function(assemblyName) System.Reflection.Assembly.Load(assemblyName)).ToArray
                  FindTypesInAssembly(a, result)
            Next

            ' These three types pass the tile test but are kept out of the list offered to the
            ' user.
            Dim excluded As New List(Of Type) From {GetType(GaldeLio.MyriadDatabaseCore6.UI.Scheduling.ScheduleLogView), GetType(GaldeLio.MyriadPlayoutCore6.UI.APPlayerView), GetType(GaldeLio.MyriadPlayoutCore6.UI.DisabledTileView)}
            result.RemoveAll(Function(t) excluded.Contains(t))

            ' Sorting happens before Distinct, and Distinct compares Type identity, so a type
            ' found twice appears once while two different types with the same Name both remain.
            Return result.OrderBy(Function(s) s.Name).Distinct.ToList
      End Function

      ''' <summary>
      ''' Appends matching types to the shared result list in the order GetTypes returns them;
      ''' ordering and de-duplication are left to FindViewTileTypes.
      ''' </summary>
      Private Sub FindTypesInAssembly(sourceAssembly As System.Reflection.Assembly, result As List(Of Type))
            For Each t As Type In sourceAssembly.GetTypes
                  ' A tile type must implement IViewTile, derive from UserControl and live in a
                  ' namespace starting with "GaldeLio". A type with no namespace yields Nothing
                  ' here, which If treats as False.
                  If GetType(IViewTile).IsAssignableFrom(t) AndAlso t.IsSubclassOf(GetType(UserControl)) Then
                        If t.Namespace?.StartsWith("GaldeLio") Then
                              result.Add(t)
                        End If
                  End If
            Next
      End Sub

      ''' <summary>
      ''' Appends a screen after the last one and attaches it to the main window with the same
      ''' index. With two main windows and screens 0 and 1 present, the new index is 2, which is not
      ''' below the window count of 2, so a warning is shown and nothing is added. With no screens
      ''' the index is 0.
      ''' </summary>
      Private Sub AddScreenButton_Click(sender As Object, e As RoutedEventArgs)
            Dim screens = Me.LayoutManager.ActiveLayout.Screens
            Dim newScreenIndex As Integer = If(screens.LastOrDefault IsNot Nothing, screens.LastOrDefault.Index + 1, 0)
            If newScreenIndex >= My.Application.AllMainWindows.Count Then
                  MessageBox.Show(String.Format(PlayoutCoreResources.PlayoutStringResources.YouCannotAddAnotherScreenBecauseThisComputerOnlyHas0ScreensEnabledText, My.Application.AllMainWindows.Count), GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
                  Exit Sub
            End If
            ' A new screen copies the grid size of the current last screen, or 10 by 10 when there
            ' is none; both branches of the Index expression yield newScreenIndex.
            Dim screen As New LayoutScreen With
                {
                    .Index = If(screens.LastOrDefault IsNot Nothing, newScreenIndex, 0),
                    .TotalColumns = If(screens.LastOrDefault Is Nothing, 10, screens.LastOrDefault.TotalColumns),
                    .TotalRows = If(screens.LastOrDefault Is Nothing, 10, screens.LastOrDefault.TotalRows)
                }
            ' The screen's View is the containing panel of the main window at the same index,
            ' which is why the index must be below the window count.
            screen.View = My.Application.AllMainWindows(newScreenIndex).ContainingPanel
            screens.Add(screen)
            Me.LayoutManager.SetupScreenGridSize(screen.View, screen)
      End Sub

      ''' <summary>
      ''' Removes a screen only when it is the last one in the list, is not the only one and has no
      ''' containers. After removal every selection property is cleared so nothing keeps pointing at
      ''' the removed screen.
      ''' </summary>
      Private Sub RemoveScreenButton_Click(sender As Object, e As RoutedEventArgs)
            Dim screens = Me.LayoutManager.ActiveLayout.Screens

            If screens.Count = 1 Then
                  MessageBox.Show(PlayoutCoreResources.PlayoutStringResources.YouCannotRemoveFirstScreenText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
                  Exit Sub
            End If

            ' A reference comparison, so the selected screen must be the very object at the end of
            ' the list; with no screen selected this falls to the "only last screen" message.
            If SelectedScreen Is screens.LastOrDefault Then
                  If HasItems(SelectedScreen.Containers) Then
                        MessageBox.Show(PlayoutCoreResources.PlayoutStringResources.YouNeedToRemoveAllContainersFromScreenBeforeCanBeRemovedText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                        Exit Sub
                  End If
                  screens.Remove(SelectedScreen)
                  SelectedTile = Nothing
                  SelectedContainer = Nothing
                  SelectedScreen = Nothing
                  SelectedLayoutNode = Nothing
                  PropertyGridDisplayItem = Nothing
            Else
                  MessageBox.Show(PlayoutCoreResources.PlayoutStringResources.YouCanOnlyRemoveLastScreenText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
            End If

      End Sub

      Private Sub AddTabContainerButton_Click(sender As Object, e As RoutedEventArgs)
            AddContainer(Container.ContainerTypeEnum.tab)
      End Sub

      Private Sub AddFrameContainerButton_Click(sender As Object, e As RoutedEventArgs)
            AddContainer(Container.ContainerTypeEnum.frame)
      End Sub

      ''' <summary>
      ''' Creates a container of the given type on the selected screen and puts a first tile of the
      ''' user's choice in it. The screen must be selected and have a View; cancelling the tile
      ''' prompt aborts before anything changes. The container defaults to column 0, row 0 and a 3
      ''' by 3 span, and some tile types ask for larger spans bounded by 1 and the screen's size.
      ''' </summary>
      Private Sub AddContainer(newType As Container.ContainerTypeEnum)
            Dim screen As LayoutScreen = SelectedScreen
            If screen Is Nothing Then
                  MessageBox.Show(PlayoutCoreResources.PlayoutStringResources.PleaseSelectScreenFirstText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
                  Exit Sub
            End If
            If screen.View Is Nothing Then
                  MessageBox.Show(PlayoutCoreResources.PlayoutStringResources.SelectedScreenCannotBeEditedBecauseItsNotEnabledInMyriadsApplicationSettingsText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
                  Exit Sub
            End If

            Dim newTile As Tile = PromptUserForNewTileType()
            If newTile Is Nothing Then Exit Sub

            ' Position fields that a case below does not set keep these defaults, so "PadView"
            ' keeps ColumnSpan 3 and only changes RowSpan.
            Dim pos As New ContainerPosition With {.Column = 0, .Row = 0, .ColumnSpan = 3, .RowSpan = 3}
            Select Case newTile.Type
                  Case "MediaLibraryView", "MediaGridView", "FavouritesSetView", "LogView", "SmartInfoView" : pos.ColumnSpan = ToRange(6, 1, screen.TotalColumns) : pos.RowSpan = ToRange(6, 1, screen.TotalRows)
                  Case "PadView" : pos.RowSpan = ToRange(6, 1, screen.TotalRows)
                  Case "MediaPlayersView" : pos.ColumnSpan = ToRange(6, 1, screen.TotalColumns) : pos.RowSpan = ToRange(2, 1, screen.TotalRows)
                  Case "MiniMediaPlayersView" : pos.ColumnSpan = ToRange(5, 1, screen.TotalColumns) : pos.RowSpan = ToRange(1, 1, screen.TotalRows)
                  Case "NowPlayingView" : pos.ColumnSpan = ToRange(3, 1, screen.TotalColumns) : pos.RowSpan = ToRange(5, 1, screen.TotalRows)
            End Select

            ' Picks the container reaching furthest right and, among equals, the one reaching
            ' furthest down; the new container is placed relative to it.
            Dim lastCont = screen.Containers.OrderByDescending(Function(c) c.Position.Column + c.Position.ColumnSpan).ThenByDescending(Function(c) c.Position.Row + c.Position.RowSpan).FirstOrDefault
            If lastCont IsNot Nothing Then
                  ' Placement example on a 12 by 12 screen: if the last container ends at column
                  ' 6, the new one starts at row 0, column 6, and a span of 6 fits because 6 + 6
                  ' is not above 12. If it ends at column 12 but at row 6, the new one goes under
                  ' it at row 6 in the same column. If it fills both ways, the default 0,0 origin
                  ' is kept.
                  If lastCont.Position.Column + lastCont.Position.ColumnSpan < screen.TotalColumns Then
                        pos.Row = 0
                        pos.Column = lastCont.Position.Column + lastCont.Position.ColumnSpan
                        If pos.Column + pos.ColumnSpan > screen.TotalColumns Then
                              ' Span is cut back to the columns remaining to the right of the new
                              ' start column.
                              pos.ColumnSpan = ToRange(pos.ColumnSpan, 1, screen.TotalColumns - pos.Column)
                        End If
                  ElseIf lastCont.Position.Row + lastCont.Position.RowSpan < screen.TotalRows Then
                        pos.Column = lastCont.Position.Column
                        pos.Row = lastCont.Position.Row + lastCont.Position.RowSpan
                        If pos.Row + pos.RowSpan > screen.TotalRows Then
                              ' Span is cut back to the rows remaining below the new start row.
                              pos.RowSpan = ToRange(pos.RowSpan, 1, screen.TotalRows - pos.Row)
                        End If
                  End If
            End If

            ' The container is built with the screen's path and an empty tile collection, added to
            ' the model first, then handed to the LayoutManager to create it on the screen.
            Dim layoutContainer As New Container(screen.Path) With {.Type = newType, .Position = pos, .Tiles = New ObjectModel.ObservableCollection(Of Tile)}
            screen.Containers.Add(layoutContainer)
            Me.LayoutManager.AddContainerToScreen(layoutContainer, screen)

            ' The new container is selected by path before the tile is added, because
            ' AddTileToCurrentContainer works on SelectedContainer, which is set from the tree
            ' selection.
            LayoutTreeView.BringPathIntoView(layoutContainer.Path)
            LayoutTreeView.SelectItemByPath(layoutContainer.Path)

            AddTileToCurrentContainer(newTile)
      End Sub

      ''' <summary>
      ''' Removes the selected container only when a screen and a container are selected and the
      ''' container holds no tiles; afterwards the screen node is selected so the selection
      ''' properties move up a level.
      ''' </summary>
      Private Sub RemoveContainerButton_Click(sender As Object, e As RoutedEventArgs)
            Dim screen As LayoutScreen = SelectedScreen
            If screen Is Nothing Then
                  MessageBox.Show(PlayoutCoreResources.PlayoutStringResources.PleaseSelectScreenFirstText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
                  Exit Sub
            End If
            If SelectedContainer Is Nothing Then
                  MessageBox.Show(PlayoutCoreResources.PlayoutStringResources.PleaseSelectContainerFirstText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
                  Exit Sub
            End If
            If HasItems(SelectedContainer.Tiles) Then
                  MessageBox.Show(PlayoutCoreResources.PlayoutStringResources.YouNeedToRemoveAllTilesFromContainerBeforeCanBeRemovedText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                  Exit Sub
            End If
            Me.LayoutManager.RemoveContainerFromScreen(SelectedContainer, screen)
            LayoutTreeView.BringPathIntoView(screen.Path)
            LayoutTreeView.SelectItemByPath(screen.Path)
      End Sub

      ''' <summary>
      ''' Lets the user pick a tile type and returns a new Tile for it, or Nothing when the pick is
      ''' blank. The choices map each type Name to a readable label: a trailing "View" is cut and a
      ''' space put before each capital, so "MediaLibraryView" becomes "MediaLibrary", then " Media
      ''' Library", then "Media Library" after Trim. ToDictionary throws if two found types share a
      ''' Name.
      ''' </summary>
      Private Function PromptUserForNewTileType() As Tile
            Dim tileTypes As List(Of Type) = FindViewTileTypes()

            Dim dict As Dictionary(Of String, Object) = tileTypes.ToDictionary(Of String, Object)(Function(s) s.Name, Function(s)
                                                                                                                            Dim text As String = s.Name
                                                                                                                            If text.EndsWith("View") Then text = text.Substring(0, text.Length - 4)
                                                                                                                            text = Regex.Replace(text, "([A-Z])", " $1").Trim
                                                                                                                            Return text
                                                                                                                      End Function)
            ' Keys are hidden in the picker; the returned string is used as the type name.
            Dim typeName As String = SelectItemWindow.Show(Me, dict, New SelectItemWindow.SelectItemParams With {.DisplayKey = False})

            Dim newTile As Tile
            If String.IsNullOrWhiteSpace(typeName) Then
                  newTile = Nothing
            Else
                  ' The tile starts with an empty path and both Header and Type set to the type
                  ' name; its ParentPath is set when it is added to a container.
                  Dim t As New Tile("") With {.Header = typeName, .Type = typeName}
                  ' The readable label replaces the header only when the returned name is one of
                  ' the offered keys.
                  If dict.ContainsKey(typeName) Then t.Header = dict(typeName)
                  newTile = t
            End If
            Return newTile
      End Function

      ''' <summary>
      ''' Same screen checks as AddContainer, then adds the picked tile to the selected container;
      ''' with no container selected the tile is silently dropped by AddTileToCurrentContainer.
      ''' </summary>
      Private Sub AddTileButton_Click(sender As Object, e As RoutedEventArgs)
            Dim screen As LayoutScreen = SelectedScreen
            If screen Is Nothing Then
                  MessageBox.Show(PlayoutCoreResources.PlayoutStringResources.PleaseSelectScreenFirstText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
                  Exit Sub
            End If
            If screen.View Is Nothing Then
                  MessageBox.Show(PlayoutCoreResources.PlayoutStringResources.SelectedScreenCannotBeEditedBecauseItsNotEnabledInMyriadsApplicationSettingsText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
                  Exit Sub
            End If

            Dim newTile As Tile = PromptUserForNewTileType()
            If newTile Is Nothing Then Exit Sub

            AddTileToCurrentContainer(newTile)
      End Sub

      ''' <summary>
      ''' Adds a tile to SelectedContainer: a frame container may hold only one tile, a tab
      ''' container any number. The tile's ParentPath is set before it is added to the model, then
      ''' the LayoutManager creates its view, and finally the tree selects the new tile.
      ''' </summary>
      Private Sub AddTileToCurrentContainer(newTile As Tile)
            If SelectedContainer Is Nothing Then Exit Sub
            If SelectedContainer.Type = Container.ContainerTypeEnum.frame AndAlso HasItems(SelectedContainer.Tiles) Then
                  MessageBox.Show(PlayoutCoreResources.PlayoutStringResources.YouCanOnlyHaveOneTileInFrameContainerText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
                  Exit Sub
            End If
            newTile.ParentPath = SelectedContainer.Path
            SelectedContainer.Tiles.Add(newTile)
            ' The local layouts folder is passed along with two Nothing arguments for the view to
            ' be created.
            Me.LayoutManager.AddTileToContainer(newTile, SelectedContainer, Me.LayoutManager.LocalLayoutsPath, Nothing, Nothing)

            LayoutTreeView.BringPathIntoView(newTile.Path)
            LayoutTreeView.SelectItemByPath(newTile.Path)
      End Sub

      ''' <summary>
      ''' Removes the selected tile after confirmation. Screen, container and tile must all be
      ''' selected; the confirmation defaults to No and any answer other than No proceeds. The
      ''' manager removes the tile first, then its view is torn down if it has one.
      ''' </summary>
      Private Sub RemoveTileButton_Click(sender As Object, e As RoutedEventArgs)
            Dim screen As LayoutScreen = SelectedScreen
            If screen Is Nothing Then
                  MessageBox.Show(PlayoutCoreResources.PlayoutStringResources.PleaseSelectScreenFirstText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
                  Exit Sub
            End If
            Dim layoutContainer As Container = SelectedContainer
            If layoutContainer Is Nothing Then
                  MessageBox.Show(PlayoutCoreResources.PlayoutStringResources.PleaseSelectContainerFirstText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
                  Exit Sub
            End If
            Dim tileToRemove As Tile = SelectedTile
            If tileToRemove Is Nothing Then
                  MessageBox.Show(PlayoutCoreResources.PlayoutStringResources.PleaseSelectTileFirstText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
                  Exit Sub
            End If
            If MessageBox.Show(String.Format(PlayoutCoreResources.PlayoutStringResources.AreYouSureYouWantToRemoveTileQuestionText, tileToRemove.Header), GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) <> MessageBoxResult.No Then
                  Me.LayoutManager.RemoveTileFromContainer(tileToRemove, layoutContainer)
                  If tileToRemove?.View IsNot Nothing Then My.Application.TeardownViewTile(tileToRemove?.View)
            End If
      End Sub

      ''' <summary>
      ''' Routes the single remove button to the handler for the selected node's type; a Layout or
      ''' any other node does nothing.
      ''' </summary>
      Private Sub RemoveNodeButton_Click(sender As Object, e As RoutedEventArgs)
            If TypeOf Me.SelectedLayoutNode Is Tile Then
                  RemoveTileButton_Click(sender, e)
            ElseIf TypeOf Me.SelectedLayoutNode Is Container Then
                  RemoveContainerButton_Click(sender, e)
            ElseIf TypeOf Me.SelectedLayoutNode Is LayoutScreen Then
                  RemoveScreenButton_Click(sender, e)
            End If
      End Sub

      ''' <summary>
      ''' Moves the selected container one place earlier in its screen's collection; the first
      ''' container, or one not found (index -1), is left alone.
      ''' </summary>
      Private Sub MoveContainerUpClick(sender As Object, e As RoutedEventArgs)
            If SelectedContainer Is Nothing OrElse SelectedScreen Is Nothing Then Exit Sub
            Dim index As Integer = SelectedScreen.Containers.IndexOf(SelectedContainer)
            If index <= 0 Then Exit Sub
            SelectedScreen.Containers.Move(index, index - 1)
      End Sub

      Private Sub MoveContainerDownClick(sender As Object, e As RoutedEventArgs)
            If SelectedContainer Is Nothing OrElse SelectedScreen Is Nothing Then Exit Sub
            Dim index As Integer = SelectedScreen.Containers.IndexOf(SelectedContainer)
            ' With three containers the last has index 2, which equals Count - 1, so moving it
            ' down is a no-op.
            If index < 0 Or index >= SelectedScreen.Containers.Count - 1 Then Exit Sub
            SelectedScreen.Containers.Move(index, index + 1)
      End Sub

      ''' <summary>
      ''' Moves the selected tile one place earlier and, when it is shown in a tab, reorders the tab
      ''' control to match by removing the tab and reinserting it at the new index. This assumes the
      ''' tab order matches the Tiles order.
      ''' </summary>
      Private Sub MoveTileUpClick(sender As Object, e As RoutedEventArgs)
            If SelectedContainer Is Nothing OrElse SelectedTile Is Nothing Then Exit Sub
            Dim index As Integer = SelectedContainer.Tiles.IndexOf(SelectedTile)
            If index <= 0 Then Exit Sub
            SelectedContainer.Tiles.Move(index, index - 1)
            If TypeOf SelectedTile.ViewHolder Is Telerik.Windows.Controls.RadTabItem Then
                  Dim tabItem As Telerik.Windows.Controls.RadTabItem = SelectedTile.ViewHolder
                  Dim tabControl As Telerik.Windows.Controls.RadTabControl = TryCast(tabItem.Parent, Telerik.Windows.Controls.RadTabControl)
                  If tabControl IsNot Nothing Then
                        tabControl.Items.Remove(tabItem)
                        tabControl.Items.Insert(index - 1, tabItem)
                  End If
            End If
      End Sub
      ''' <summary>
      ''' Mirror of MoveTileUpClick for moving one place later. The tab is reselected after
      ''' reinsertion, and the tab work is wrapped so a failure there leaves the model move in
      ''' place.
      ''' </summary>
      Private Sub MoveTileDownClick(sender As Object, e As RoutedEventArgs)
            If SelectedContainer Is Nothing OrElse SelectedTile Is Nothing Then Exit Sub
            Dim index As Integer = SelectedContainer.Tiles.IndexOf(SelectedTile)
            If index < 0 Or index >= SelectedContainer.Tiles.Count - 1 Then Exit Sub
            SelectedContainer.Tiles.Move(index, index + 1)
            Try
                  If TypeOf SelectedTile.ViewHolder Is Telerik.Windows.Controls.RadTabItem Then
                        Dim tabItem As Telerik.Windows.Controls.RadTabItem = SelectedTile.ViewHolder
                        Dim tabControl As Telerik.Windows.Controls.RadTabControl = TryCast(tabItem.Parent, Telerik.Windows.Controls.RadTabControl)
                        If tabControl IsNot Nothing Then
                              tabControl.Items.Remove(tabItem)
                              tabControl.Items.Insert(index + 1, tabItem)
                              tabItem.IsSelected = True
                        End If
                  End If
            Catch ex As Exception

            End Try
      End Sub

      ''' <summary>
      ''' Creates a new layout file. The user gives a file name, which is resolved to a full path; a
      ''' blank result means the local layouts folder was not found. An existing file needs
      ''' overwrite confirmation, then the header is asked for and defaults to the file name without
      ''' extension. The layout gets one 12 by 12 screen per main window, is saved, the layout list
      ''' is reloaded and the new file is selected by matching its filename.
      ''' </summary>
      Private Sub LayoutNewButton_Click(sender As Object, e As RoutedEventArgs) Handles LayoutNewButton.Click
            Dim layoutFilename As String = ""
            If GoodInputbox.Show(Me, PlayoutCoreResources.PlayoutStringResources.WhatFilenameForYourNewLayoutQuestionText, layoutFilename, layoutFilename, PlayoutCoreResources.PlayoutStringResources.NewLayoutText, New GoodInputBoxParams(GoodInputBoxParams.ValidCharsEnum.Filename)) Then
                  layoutFilename = Me.LayoutManager.ResolveLayoutFullFilename(layoutFilename)
                  If String.IsNullOrWhiteSpace(layoutFilename) Then
                        MessageBox.Show(PlayoutCoreResources.PlayoutStringResources.LocalLayoutsPathCouldNotBeFoundText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
                        Exit Sub
                  End If

                  ' OrElse means the overwrite question is only asked when the file already
                  ' exists; an answer other than No continues.
                  If Not Me.LayoutManager.CheckLayoutFileExists(layoutFilename) OrElse MessageBox.Show(String.Format(PlayoutCoreResources.PlayoutStringResources.ThereAlreadyLayoutFile0DoYouWantToOverwriteItQuestionText, layoutFilename), GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) <> MessageBoxResult.No Then
                        Dim newLayout As New Layout With {.Filename = layoutFilename, .Header = Path.GetFileNameWithoutExtension(layoutFilename)}
                        If GoodInputbox.Show(Me, PlayoutCoreResources.PlayoutStringResources.WhatDoYouWantHeaderForNewLayoutToBeNameWillBeShownOnLayoutsMenuText, newLayout.Header, newLayout.Header, PlayoutCoreResources.PlayoutStringResources.NewLayoutText, New GoodInputBoxParams(GoodInputBoxParams.ValidCharsEnum.Any)) Then
                              For i As Integer = 0 To My.Application.AllMainWindows.Count - 1
                                    newLayout.Screens.Add(New LayoutScreen With {.Index = i, .TotalColumns = 12, .TotalRows = 12})
                              Next

                              Using New WaitCursor
                                    If newLayout.SaveToFile(layoutFilename, False) Then
                                          Me.LayoutManager.LoadLayouts()
                                          ' Found by filename after the reload, so the saved file
                                          ' must appear in AllLocalLayoutInfos under exactly the
                                          ' resolved name for SelectLayout to receive it.
                                          Dim newLayoutInfo As LayoutInfo = Me.LayoutManager.AllLocalLayoutInfos.FirstOrDefault(Function(l) l.Filename = layoutFilename)
                                          Me.LayoutManager.SelectLayout(newLayoutInfo)
                                          MessageBox.Show(PlayoutCoreResources.PlayoutStringResources.YourLayoutHasBeenSavedText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                                    End If
                              End Using
                              ' Recorded whenever the header prompt was accepted, whether or not
                              ' the save succeeded.
                              _WindowWatcher.TrackEvent("NewLayout")
                        End If
                  End If
            End If
      End Sub

      ''' <summary>
      ''' Imports a layout file into the local layouts folder. The chosen file must be non-empty and
      ''' load as a layout of version 5.0 or later. It is copied under its own file name, replacing
      ''' an existing file after confirmation, and the list is then reloaded and the copy selected.
      ''' The layout loaded for checking is discarded; the file on disk is what gets imported.
      ''' </summary>
      Private Sub LayoutImportButton_Click(sender As Object, e As RoutedEventArgs) Handles LayoutImportButton.Click
            Dim filename As String
            Dim dialog As New Microsoft.Win32.OpenFileDialog With {
                .Filter = "Layout File (*.xml)|*.xml",
                .FilterIndex = 0,
                .Title = PlayoutCoreResources.PlayoutStringResources.SelectLayoutFileToImportColonText,
                .CheckFileExists = True,
                .Multiselect = False,
                .DefaultExt = "xml",
                .FileName = ""
            }
            If dialog.ShowDialog <> True Then Exit Sub
            ' The first non-blank entry of FileNames is used, and Nothing means nothing usable was
            ' returned.
            filename = dialog.FileNames.Where(Function(f) Not String.IsNullOrWhiteSpace(f)).FirstOrDefault
            If filename Is Nothing Then Exit Sub
            ' A file length of zero or less, as reported by GetFileLength, is refused before any
            ' parsing.
            If GetFileLength(filename) <= 0 Then
                  MessageBox.Show(String.Format(PlayoutCoreResources.PlayoutStringResources.LayoutFile0NotValidText, filename), GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
                  Exit Sub
            End If
            Using waitC As New WaitCursor
                  Dim l As New Layout
                  If l.LoadFromFile(filename, True, True) Then
                        If l.Version < 5.0 Then
                              ' Set before each message box in this block; leaving the block by
                              ' Exit Sub still disposes the WaitCursor through Using.
                              waitC.DisableCursorOverride = True
                              MessageBox.Show(String.Format(PlayoutCoreResources.PlayoutStringResources.LayoutFile0NotCompatibleWithThisVersionMyriadText, filename), GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
                              Exit Sub
                        End If
                  Else
                        waitC.DisableCursorOverride = True
                        MessageBox.Show(String.Format(PlayoutCoreResources.PlayoutStringResources.File0NotValidMyriadLayoutFileText, filename), GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
                        Exit Sub
                  End If
            End Using

            Dim fileDestination As String = Path.GetFileName(filename)
            Dim fullFilename As String = Me.LayoutManager.ResolveLayoutFullFilename(fileDestination)
            ' Only Nothing is tested here, whereas the other commands also treat a blank resolved
            ' name as a missing folder.
            If fullFilename Is Nothing Then
                  MessageBox.Show(PlayoutCoreResources.PlayoutStringResources.LocalLayoutsPathCouldNotBeFoundText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
                  Exit Sub
            End If
            If CheckFileExists(fullFilename) Then
                  If MessageBox.Show(String.Format(PlayoutCoreResources.PlayoutStringResources.ThereAlreadyLayoutWithFilename0DoYouWantToOverwriteItQuestionText, fileDestination), GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then
                        Exit Sub
                  End If
                  Try
                        ' The existing file is deleted before the copy because File.Copy without
                        ' an overwrite flag fails when the target exists; a failed delete is
                        ' reported and stops the import.
                        File.Delete(fullFilename)
                  Catch ex As Exception
                        ReportError(String.Format(PlayoutCoreResources.PlayoutStringResources.RemovingExistingLayoutFile0Text, fullFilename), ex, False)
                        Exit Sub
                  End Try
            End If
            Try
                  Using New WaitCursor
                        File.Copy(filename, fullFilename)
                        Me.LayoutManager.LoadLayouts()
                        ' The imported layout is looked up by full path ignoring case; if it is
                        ' not found the list is still reloaded but nothing new is selected.
                        Dim newLayoutInfo As LayoutInfo = Me.LayoutManager.AllLocalLayoutInfos.Where(Function(i) i.Filename.Equals(fullFilename, StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault
                        If newLayoutInfo IsNot Nothing Then
                              Me.LayoutManager.SelectLayout(newLayoutInfo)
                        End If
                  End Using
            Catch ex As Exception
                  ReportError(String.Format(PlayoutCoreResources.PlayoutStringResources.ImportingLayoutFile0Text, filename), ex, False)
            End Try
            ' Runs after a failed copy too, because the Catch reports the error and falls through.
            _WindowWatcher.TrackEvent("ImportLayout")
      End Sub

      ''' <summary>
      ''' Saves the active layout over its file after confirmation, which defaults to No. The
      ''' filename is taken from a clone of ActiveLayoutInfo with the extension forced to .xml, so a
      ''' file named "Studio.lay" would be written as "Studio.xml" while ActiveLayoutInfo itself
      ''' keeps its original Filename. After a successful save the list is reloaded and the active
      ''' layout reselected.
      ''' </summary>
      Private Sub LayoutSaveButton_Click(sender As Object, e As RoutedEventArgs) Handles LayoutSaveButton.Click
            If MessageBox.Show(PlayoutCoreResources.PlayoutStringResources.AreYouSureYouWantToSaveChangesToLayoutCannotBeUndoneText, GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) <> MessageBoxResult.No Then
                  Using New WaitCursor
                        Dim newLayout As LayoutInfo = CloneObject.CloneEx(Of LayoutInfo)(Me.LayoutManager.ActiveLayoutInfo)
                        newLayout.Filename = Path.ChangeExtension(newLayout.Filename, ".xml")
                        If Me.LayoutManager.ActiveLayout.SaveToFile(newLayout.Filename, False) Then
                              Me.LayoutManager.LoadLayouts()
                              Me.LayoutManager.SelectLayout(Me.LayoutManager.ActiveLayoutInfo)
                              MessageBox.Show(PlayoutCoreResources.PlayoutStringResources.YourLayoutHasBeenSavedText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                        End If
                  End Using
                  _WindowWatcher.TrackEvent("SaveLayout")
            End If
      End Sub

      ''' <summary>
      ''' Saves the active layout under a new name. The suggested name comes from the ValueCopyText
      ''' format applied to the current file name, then it is resolved and checked for overwrite.
      ''' The header gets the new file name appended in brackets, so header "Main" saved as "Main
      ''' copy" becomes "Main (Main copy)". The in-memory active layout takes the new filename and
      ''' header before the save is attempted.
      ''' </summary>
      Private Sub LayoutSaveAsButton_Click(sender As Object, e As RoutedEventArgs) Handles LayoutSaveAsButton.Click
            Dim newLayout As LayoutInfo = CloneObject.CloneEx(Of LayoutInfo)(Me.LayoutManager.ActiveLayoutInfo)
            Dim layoutFilename As String = String.Format(PlayoutCoreResources.PlayoutStringResources.ValueCopyText, Path.GetFileNameWithoutExtension(newLayout.Filename))
            If GoodInputbox.Show(Me, PlayoutCoreResources.PlayoutStringResources.WhatFilenameForYourNewLayoutQuestionText, layoutFilename, layoutFilename, PlayoutCoreResources.PlayoutStringResources.SaveLayoutAsText, New GoodInputBoxParams(GoodInputBoxParams.ValidCharsEnum.Filename)) Then
                  layoutFilename = Me.LayoutManager.ResolveLayoutFullFilename(layoutFilename)
                  If String.IsNullOrWhiteSpace(layoutFilename) Then
                        MessageBox.Show(PlayoutCoreResources.PlayoutStringResources.LocalLayoutsPathCouldNotBeFoundText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
                        Exit Sub
                  End If

                  If Not Me.LayoutManager.CheckLayoutFileExists(layoutFilename) OrElse MessageBox.Show(String.Format(PlayoutCoreResources.PlayoutStringResources.ThereAlreadyLayoutFile0DoYouWantToOverwriteItQuestionText, layoutFilename), GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) <> MessageBoxResult.No Then
                        Using New WaitCursor
                              newLayout.Filename = layoutFilename
                              newLayout.Header &= " (" & Path.GetFileNameWithoutExtension(layoutFilename) & ")"
                              Me.LayoutManager.ActiveLayout.Filename = newLayout.Filename
                              Me.LayoutManager.ActiveLayout.Header = newLayout.Header
                              If Me.LayoutManager.ActiveLayout.SaveToFile(newLayout.Filename, False) Then
                                    Me.LayoutManager.LoadLayouts()
                                    ' The updated clone, not the old ActiveLayoutInfo, is selected
                                    ' so the editor switches to the new file.
                                    Me.LayoutManager.SelectLayout(newLayout)
                                    MessageBox.Show(PlayoutCoreResources.PlayoutStringResources.YourLayoutHasBeenSavedText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                              End If
                        End Using
                        _WindowWatcher.TrackEvent("SaveAsLayout")
                  End If
            End If
      End Sub

      ''' <summary>
      ''' Deletes the active layout's file after confirmation, refusing when there is one layout or
      ''' none so at least one always remains.
      ''' </summary>
      Private Sub LayoutDeleteButton_Click(sender As Object, e As RoutedEventArgs) Handles LayoutDeleteButton.Click
            If Me.LayoutManager.AllLocalLayoutInfos.Count <= 1 Then
                  MessageBox.Show(PlayoutCoreResources.PlayoutStringResources.YouCannotRemoveLastAvailableLayoutText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
                  Exit Sub
            End If
            If MessageBox.Show(String.Format(PlayoutCoreResources.PlayoutStringResources.AreYouSureYouWantToDeleteThisLayout0QuestionText, Me.LayoutManager.ActiveLayout.Header), GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) <> MessageBoxResult.No Then
                  Me.LayoutManager.DeleteLayout(Me.LayoutManager.ActiveLayoutInfo.Filename)
                  _WindowWatcher.TrackEvent("DeleteLayout")
            End If
      End Sub

      ''' <summary>
      ''' Renames the active layout's file after two prompts. The user confirms, enters a new base
      ''' name, it is resolved to a full path, and overwrite is confirmed if a file already has that
      ''' name. The file is renamed, the layout list reloaded and the clone carrying the new
      ''' filename selected. Any failure is reported with ReportError and the list is left as it was
      ''' before the rename step.
      ''' </summary>
      Private Sub LayoutRenameButton_Click(sender As Object, e As RoutedEventArgs) Handles LayoutRenameButton.Click
            Dim oldLayout As LayoutInfo = CloneObject.CloneEx(Of LayoutInfo)(Me.LayoutManager.ActiveLayoutInfo)
            Dim newFilename As String = Path.GetFileNameWithoutExtension(oldLayout.Filename)
            If MessageBox.Show(String.Format(PlayoutCoreResources.PlayoutStringResources.AreYouSureYouWantToRenameThisLayoutFile0QuestionText, newFilename), GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then Exit Sub
            If GoodInputbox.Show(Me, PlayoutCoreResources.PlayoutStringResources.WhatDoYouWantToRenameThisLayoutFileToQuestionText, newFilename, newFilename, PlayoutCoreResources.PlayoutStringResources.RenameLayoutText, New GoodInputBoxParams(GoodInputBoxParams.ValidCharsEnum.Filename)) Then
                  newFilename = Me.LayoutManager.ResolveLayoutFullFilename(newFilename)
                  If String.IsNullOrWhiteSpace(newFilename) Then
                        MessageBox.Show(PlayoutCoreResources.PlayoutStringResources.LocalLayoutsPathCouldNotBeFoundText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
                        Exit Sub
                  End If

                  If Not Me.LayoutManager.CheckLayoutFileExists(newFilename) OrElse MessageBox.Show(String.Format(PlayoutCoreResources.PlayoutStringResources.ThereAlreadyLayoutFile0DoYouWantToOverwriteItQuestionText, newFilename), GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) <> MessageBoxResult.No Then
                        Using New WaitCursor
                              Try
                                    ' FileSystem.RenameFile takes a bare name, not a path, so only
                                    ' the file name part of the resolved path is passed. The file
                                    ' stays in its current folder. An existing file with the new
                                    ' name is removed first, as the overwrite was confirmed.
                                    Dim renameTarget As String = Path.Combine(Path.GetDirectoryName(oldLayout.Filename), Path.GetFileName(newFilename))
                                    ' The delete is skipped when the target is the old file itself
                                    ' ignoring case, so renaming to the same name only with
                                    ' different case does not delete the source.
                                    If File.Exists(renameTarget) AndAlso Not String.Equals(renameTarget, oldLayout.Filename, StringComparison.OrdinalIgnoreCase) Then File.Delete(renameTarget)
                                    My.Computer.FileSystem.RenameFile(oldLayout.Filename, Path.GetFileName(newFilename))
                                    ' From here the clone and the active layout carry the resolved
                                    ' path returned by ResolveLayoutFullFilename.
                                    oldLayout.Filename = newFilename
                                    Me.LayoutManager.ActiveLayout.Filename = oldLayout.Filename
                                    Me.LayoutManager.LoadLayouts()
                                    Me.LayoutManager.SelectLayout(oldLayout)
                                    MessageBox.Show(PlayoutCoreResources.PlayoutStringResources.YourLayoutHasBeenRenamedText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                              Catch ex As Exception
                                    ReportError(PlayoutCoreResources.PlayoutStringResources.RenamingTheFileText, ex, False, False)
                              End Try
                        End Using
                        _WindowWatcher.TrackEvent("Renameayout")
                  End If
            End If
      End Sub

      ''' <summary>
      ''' Discards unsaved edits by selecting the active layout again from file; a copy of the
      ''' active info is passed rather than the object the manager already holds as active.
      ''' </summary>
      Private Sub LayoutReloadButton_Click(sender As Object, e As RoutedEventArgs) Handles LayoutReloadButton.Click
            If MessageBox.Show(PlayoutCoreResources.PlayoutStringResources.AreYouSureYouDiscardAnyChangesReloadLayoutQuestionText, GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) <> MessageBoxResult.No Then
                  Using New WaitCursor
                        Dim reloadInfo As LayoutInfo = CloneObject.CloneEx(Of LayoutInfo)(Me.LayoutManager.ActiveLayoutInfo)
                        Me.LayoutManager.SelectLayout(reloadInfo)
                  End Using
                  _WindowWatcher.TrackEvent("ReloadLayout")
            End If
      End Sub

      Public Sub New()
            InitializeComponent()
      End Sub

      ''' <summary>
      ''' Runs once the window's native handle exists, so the dark-theme background hook is attached
      ''' only after that point, and only under the dark theme.
      ''' </summary>
      Protected Overrides Sub OnSourceInitialized(e As EventArgs)
            MyBase.OnSourceInitialized(e)
            If TelerikMethods.Current.IsDarkTheme Then BackgroundColourManager.HookWindowForBackground(Me)
      End Sub

      Private Sub LayoutEditorWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
            ' WPF formats bound values with en-US by default; setting Language from the current
            ' thread culture makes numbers and dates in this window follow the user's culture.
            Me.Language = System.Windows.Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)

            ' Grid lines are turned on for every main window panel that is a Grid, so the cell
            ' grid that positions containers is visible while editing.
            For Each mw As IMainWindowBasic In My.Application.AllMainWindows
                  Dim panelGrid As System.Windows.Controls.Grid = TryCast(mw.ContainingPanel, Grid)
                  If panelGrid IsNot Nothing Then panelGrid.ShowGridLines = True
            Next
      End Sub

      ''' <summary>
      ''' Clearing the selections runs the setters, which remove the red outlines from the selected
      ''' tile's view and the container's view; grid lines are then turned off on the same panels
      ''' that Loaded turned them on for.
      ''' </summary>
      Private Sub LayoutEditorWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
            SelectedLayoutNode = Nothing
            SelectedTile = Nothing
            SelectedContainer = Nothing
            SelectedScreen = Nothing
            For Each mw As IMainWindowBasic In My.Application.AllMainWindows
                  Dim panelGrid As System.Windows.Controls.Grid = TryCast(mw.ContainingPanel, Grid)
                  If panelGrid IsNot Nothing Then panelGrid.ShowGridLines = False
            Next
      End Sub

      ''' <summary>
      ''' Opens the audio monitor's settings only when the selected tile's view is an
      ''' AudioMonitorView; a SelectedTile of Nothing is not checked before its View is read.
      ''' </summary>
      Private Sub AudioMonitorSettingsButton_OnClick(sender As Object, e As RoutedEventArgs)
            If TypeOf Me.SelectedTile.View Is AudioMonitorView Then CType(Me.SelectedTile.View, AudioMonitorView).DisplaySettingsCommand.Execute()
      End Sub
End Class
End Namespace
