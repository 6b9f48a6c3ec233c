Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports Prism.Commands

Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>
    ''' The log tile: one hour of a station's log at a time, with an item highlit. It moves by item,
    ''' page and hour, jumps to a time, and cues, plays, previews, edits the segue of, deletes and
    ''' chains the highlit item.
    ''' </summary>
    Partial Public Class LogView
        Inherits UserControl
        Implements IViewTileStation, IViewTileDatabase, IViewTileScheduledLog, IViewTileMediaPreviewSource, IViewTileQae, INotifyPropertyChanged

        ''' <summary>The items shown, and the one highlit.</summary>
        Public Class LogViewItems
            Inherits ObservableCollection(Of LogItem)

            ''' <summary>
            ''' Highlight sets this together with the grid's selection, the grid's SelectionChanged
            ''' handler copies the selection back into it, and ShowHourAsync clears it on each new
            ''' hour.
            ''' </summary>
            Public Property HighlitItem As LogItem
        End Class

        ''' <summary>How many items a page moves.</summary>
        Private Const PAGE_ITEMS As Integer = 10

        ''' <summary>
        ''' The grid allows one read-only selection at a time, so the selection and HighlitItem
        ''' always name a single item or none.
        ''' </summary>
        Private ReadOnly _Grid As New DataGrid With {.IsReadOnly = True, .AutoGenerateColumns = False, .SelectionMode = DataGridSelectionMode.Single}
        ''' <summary>
        ''' Holds the sequence base of the hour shown. It stays 0 until ShowHourAsync first
        ''' succeeds, and JumpToHourStartAsync takes 0 to mean no hour is shown yet and counts from
        ''' now.
        ''' </summary>
        Private _HourSequenceBase As Integer

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        Public Event SegEditItem(sender As IViewTileScheduledLog, e As IViewTileScheduledLog.SegEditLogItemEventArgs) Implements IViewTileScheduledLog.SegEditItem
        Public Event ScheduleHours(sender As IViewTileScheduledLog, e As IViewTileScheduledLog.ScheduleHoursEventArgs) Implements IViewTileScheduledLog.ScheduleHours
        Public Event PreviewMediaItem(sender As Object, e As IViewTileMediaPreviewSource.PreviewMediaItemEventArgs) Implements IViewTileMediaPreviewSource.PreviewMediaItem

        Public ReadOnly Property VisibleLogViewItems As New LogViewItems
        ''' <summary>The tile shows now when it starts.</summary>
        Public Property AutoJumpToNowOnStartup As Boolean = True

        Private _StationId As Integer
        ''' <summary>The station whose log is shown: a tile already running shows the new station's log at once (a station opened after the layout).</summary>
        Public Property StationId As Integer Implements IViewTileStation.StationId
            Get
                Return _StationId
            End Get
            Set(value As Integer)
                ' Setting the same station again returns before any reload. A new station restarts
                ' the tile only once a user is set, and StartTile reads the log only when
                ' AutoJumpToNowOnStartup is on.
                If _StationId = value Then Return
                _StationId = value
                If CurrentUser IsNot Nothing Then StartTile()
            End Set
        End Property
        ''' <summary>
        ''' A value of -1 means unlocked. Only the Log property reads it; the play, preview and
        ''' segue-edit requests carry StationId.
        ''' </summary>
        Public Property LockToStationId As Integer = -1 Implements IViewTileStation.LockToStationId
        Public Property AttributesStationId As Integer Implements IViewTileStation.AttributesStationId
        Public Property MyriadDatabase As MyriadDatabase Implements IViewTileDatabase.MyriadDatabase
        ''' <summary>The station's audio engine: the log starts at the item highlit last when it isn't running.</summary>
        Public Property Qae As QnxtAudioEngine Implements IViewTileQae.Qae
        Public Property StationRecentInfo As StationRecentInformation Implements IViewTileQae.StationRecentInfo
        Public Property AppCallback As IAppCallback Implements IViewTileDatabase.AppCallback
        Public Property CurrentUser As MyriadUser Implements IViewTile.CurrentUser
        Public Property SharedSettings As SharedSettings Implements IViewTile.SharedSettings
        Public ReadOnly Property HasRibbon As Boolean = False Implements IViewTile.HasRibbon
        Public Property IsRibbonMinimised As Boolean Implements IViewTile.IsRibbonMinimised
        Public ReadOnly Property TileTitle As String = "Log" Implements IViewTile.TileTitle
        Public ReadOnly Property MetricsWatcher As ViewWatcher = New ViewWatcher(Me) Implements IViewTile.MetricsWatcher

        ''' <summary>
        ''' The caller argument is ignored. These commands discard the Boolean that their jump or
        ''' change returns.
        ''' </summary>
        Public ReadOnly Property JumpToNowCommand As New DelegateCommand(Of DelegateCommandCallerTypeEnum)(Async Sub(caller) Await JumpToNowAsync())
        Public ReadOnly Property JumpToNextHourStartCommand As New DelegateCommand(Async Sub() Await JumpToNextHourStartAsync())
        Public ReadOnly Property JumpToPreviousHourStartCommand As New DelegateCommand(Async Sub() Await JumpToPreviousHourStartAsync())
        Public ReadOnly Property ScrollItemUpCommand As New DelegateCommand(AddressOf ScrollItemUpByUser)
        Public ReadOnly Property ScrollItemDownCommand As New DelegateCommand(AddressOf ScrollItemDownByUser)
        Public ReadOnly Property ScrollPageUpCommand As New DelegateCommand(AddressOf ScrollPageUp)
        Public ReadOnly Property ScrollPageDownCommand As New DelegateCommand(AddressOf ScrollPageDown)
        ''' <summary>
        ''' Cue and play differ only in the cueOnly flag passed to PlayHighlitItemAsync.
        ''' </summary>
        Public ReadOnly Property CueLogItemCommand As New DelegateCommand(Of QuickPlayMediaModeEnum)(Async Sub(mode) Await PlayHighlitItemAsync(mode, True))
        Public ReadOnly Property PlayLogItemCommand As New DelegateCommand(Of QuickPlayMediaModeEnum)(Async Sub(mode) Await PlayHighlitItemAsync(mode, False))
        Public ReadOnly Property PreviewItemCommand As New DelegateCommand(Of QuickPlayMediaModeEnum)(AddressOf PreviewHighlitItem)
        Public ReadOnly Property SegEditCommand As New DelegateCommand(Of LogItem)(AddressOf SegEdit)
        Public ReadOnly Property DeleteItemCommand As New DelegateCommand(Of LogItem)(Async Sub(item) Await DeleteItemAsync(item))
        Public ReadOnly Property SoftDeleteRestoreItemCommand As New DelegateCommand(Of LogItem)(Async Sub(item) Await SoftDeleteRestoreItemAsync(item))
        Public ReadOnly Property ToggleItemChainTypeCommand As New DelegateCommand(Of LogItem)(Async Sub(item) Await ToggleItemChainTypeAsync(item))

        Public Sub New()
            For Each column In {NameOf(LogItem.EstimatedStartDateTimeUtc), NameOf(LogItem.ItemTitle), NameOf(LogItem.ItemType), NameOf(LogItem.ChainType)}
                ' Each column binds to the LogItem property of that name and uses the name as its
                ' header.
                _Grid.Columns.Add(New DataGridTextColumn With {.Header = column, .Binding = New Data.Binding(column)})
            Next
            _Grid.ItemsSource = VisibleLogViewItems
            AddHandler _Grid.SelectionChanged, Sub()
                                                   ' Selections made in code by Highlight also come
                                                   ' through here, so the engine's
                                                   ' LastHighlightedLogItemSequence follows both user
                                                   ' and code moves, but a Nothing selection leaves it
                                                   ' alone.
                                                   VisibleLogViewItems.HighlitItem = TryCast(_Grid.SelectedItem, LogItem)
                                                   If Qae IsNot Nothing AndAlso VisibleLogViewItems.HighlitItem IsNot Nothing Then Qae.LastHighlightedLogItemSequence = VisibleLogViewItems.HighlitItem.ItemSequence
                                               End Sub
            Content = _Grid
        End Sub

        Private ReadOnly Property Log As MyriadLog
            Get
                ' Nothing when no database is set, which makes every read and change below return
                ' False or do nothing. A lock of 0 or more wins over StationId.
                Return MyriadDatabase?.GetSharedPlayoutLog(If(LockToStationId >= 0, LockToStationId, StationId), True)
            End Get
        End Property

#Region " Moving "
        ''' <summary>Shows the hour of the time and highlights its first item starting then or later (else its last); False when the log can't be read.</summary>
        Public Async Function JumpToAsync(utc As Date) As Task(Of Boolean)
            ' ToUniversalTime leaves a Utc date as it is and converts a Local or Unspecified one,
            ' so the hour and the item comparison below both work in UTC.
            If Not Await ShowHourAsync(LogItemSequence.GetSequenceBaseFromUtcDateTime(utc.ToUniversalTime)) Then Return False
            ' For example, with items at 10:00, 10:03 and 10:07, a time of 10:05 highlights 10:07
            ' and a time of 10:59 falls back to 10:07. An empty hour highlights Nothing but still
            ' returns True.
            Highlight(If(VisibleLogViewItems.FirstOrDefault(Function(i) i.EstimatedStartDateTimeUtc >= utc.ToUniversalTime), VisibleLogViewItems.LastOrDefault))
            Return True
        End Function

        ''' <summary>Shows the item's hour and highlights the item offset places after it.</summary>
        Public Async Function JumpToAsync(sequence As LogItemSequence, offset As Integer) As Task(Of Boolean)
            If Not Await ShowHourAsync(sequence.SequenceBase) Then Return False
            ' An item is found by its Reference. When the sequence carries Reference 0, the first
            ' item at or after its index is taken instead.
            Dim index = VisibleLogViewItems.ToList.FindIndex(Function(i) i.Reference = sequence.Reference OrElse (sequence.Reference = 0 AndAlso i.ItemSequence.SequenceIndex >= sequence.SequenceIndex))
            ' The result is clamped to the hour: with 10 items, a match at index 8 and an offset
            ' of 5 highlights index 9. When nothing matches, no item is highlighted and True is
            ' still returned.
            If index >= 0 Then Highlight(VisibleLogViewItems(Math.Min(VisibleLogViewItems.Count - 1, Math.Max(0, index + offset))))
            Return True
        End Function

        Public Function JumpToNowAsync() As Task(Of Boolean)
            Return JumpToAsync(Date.UtcNow)
        End Function

        Public Function JumpToNextHourStartAsync() As Task(Of Boolean)
            Return JumpToHourStartAsync(1)
        End Function

        Public Function JumpToPreviousHourStartAsync() As Task(Of Boolean)
            Return JumpToHourStartAsync(-1)
        End Function

        Private Async Function JumpToHourStartAsync(hours As Integer) As Task(Of Boolean)
            ' The offset is added to the time of the hour shown, or to now before any hour has
            ' been shown, so next and previous move one hour from what is on screen.
            Dim hour = If(_HourSequenceBase > 0, LogItemSequence.GetUtcDateTimeFromSequenceBase(_HourSequenceBase), Date.UtcNow).AddHours(hours)
            If Not Await ShowHourAsync(LogItemSequence.GetSequenceBaseFromUtcDateTime(hour)) Then Return False
            ' An empty hour highlights Nothing.
            Highlight(VisibleLogViewItems.FirstOrDefault)
            Return True
        End Function

        Public Sub ScrollItemUpByUser()
            MoveHighlight(-1)
        End Sub

        Public Sub ScrollItemDownByUser()
            MoveHighlight(1)
        End Sub

        Public Sub ScrollPageUp()
            MoveHighlight(-PAGE_ITEMS)
        End Sub

        Public Sub ScrollPageDown()
            MoveHighlight(PAGE_ITEMS)
        End Sub

        Private Sub MoveHighlight(items As Integer)
            If VisibleLogViewItems.Count = 0 Then Return
            ' With nothing highlit, IndexOf gives -1, so one down selects the first item, one up
            ' clamps to 0, and a page down selects index 9.
            Dim index = VisibleLogViewItems.IndexOf(VisibleLogViewItems.HighlitItem)
            ' Moves never leave the hour: with 25 items and index 20 highlit, a page down stops at
            ' index 24.
            Highlight(VisibleLogViewItems(Math.Min(VisibleLogViewItems.Count - 1, Math.Max(0, index + items))))
        End Sub

        Private Sub Highlight(item As LogItem)
            ' HighlitItem is set before the selection, so the SelectionChanged handler writes back
            ' the same item and also records its sequence on the engine.
            VisibleLogViewItems.HighlitItem = item
            _Grid.SelectedItem = item
            If item IsNot Nothing Then _Grid.ScrollIntoView(item)
        End Sub

        Private Async Function ShowHourAsync(sequenceBase As Integer) As Task(Of Boolean)
            ' The log is taken once into a local, so the read and the checks use the same
            ' MyriadLog.
            Dim log = Me.Log
            If log Is Nothing Then Return False
            ' The whole hour, from index 0 to SequenceLastHourIndex, is read on a worker thread
            ' through Task.Run, and the Await resumes on the caller's context before the items are
            ' replaced.
            Dim items = Await Task.Run(Function() log.ReadItems(New LogItemSequence(sequenceBase, 0), New LogItemSequence(sequenceBase, ILog.SequenceLastHourIndex), LogItemAdditionalInfoEnum.All, Nothing, True))
            ' A failed read keeps the previous hour on screen and _HourSequenceBase unchanged.
            If items Is Nothing Then Return False
            _HourSequenceBase = sequenceBase
            VisibleLogViewItems.Clear()
            items.ForEach(Sub(i) VisibleLogViewItems.Add(i))
            ' The highlight is cleared so that each caller picks its own item in the new hour.
            VisibleLogViewItems.HighlitItem = Nothing
            Return True
        End Function
#End Region

#Region " The highlit item "
        Private Async Function PlayHighlitItemAsync(mode As QuickPlayMediaModeEnum, cueOnly As Boolean) As Task
            Dim item = VisibleLogViewItems.HighlitItem
            ' This does nothing without a highlit media item or an AppCallback. The request
            ' carries StationId and the database for the callback to use.
            If item?.MediaItem Is Nothing OrElse AppCallback Is Nothing Then Return
            Dim params As New QuickPlayParams(item.MediaItem, mode, MediaEngCoreShared.PlayMediaSourceEnum.UnknownIgnored, PlayerOrderSettings.ItemTypesEnum.NotSet) With {.MyriadDatabase = MyriadDatabase, .StationId = StationId}
            If cueOnly Then
                Await AppCallback.QuickCueMediaItemAsync(Me, params, True)
            Else
                Await AppCallback.QuickPlayMediaItemAsync(Me, params, True)
            End If
        End Function

        Private Sub PreviewHighlitItem(mode As QuickPlayMediaModeEnum)
            Dim item = VisibleLogViewItems.HighlitItem
            ' Items without a positive MediaId are not previewed.
            If item Is Nothing OrElse item.MediaId <= 0 Then Return
            RaiseEvent PreviewMediaItem(Me, New IViewTileMediaPreviewSource.PreviewMediaItemEventArgs(StationId, item.MediaId) With {.Item = item})
        End Sub

        ''' <summary>Asks for the segue editor on the item, with the items around it in its hour.</summary>
        Private Sub SegEdit(item As LogItem)
            If item Is Nothing Then Return
            ' RelatedItems is a new list of the hour as it stands now, so later reloads of the
            ' view leave it unchanged.
            RaiseEvent SegEditItem(Me, New IViewTileScheduledLog.SegEditLogItemEventArgs With {.Database = MyriadDatabase, .StationId = StationId, .Item = item, .RelatedItems = VisibleLogViewItems.ToList})
        End Sub

        Public Async Function DeleteItemAsync(item As LogItem) As Task(Of Boolean)
            ' False here asks for a full delete, and the soft delete below passes True. Both find
            ' the item by its Reference.
            Return Await ChangeItemAsync(item, Function(log) log.DeleteItemAsync(New DeleteLogItemParams(item.Reference, False), True))
        End Function

        ''' <summary>Marks the item deleted (it can be restored from the log).</summary>
        Public Async Function SoftDeleteRestoreItemAsync(item As LogItem) As Task(Of Boolean)
            Return Await ChangeItemAsync(item, Function(log) log.DeleteItemAsync(New DeleteLogItemParams(item.Reference, True), True))
        End Function

        ''' <summary>Takes the item off the main chain, or puts it on.</summary>
        Public Async Function ToggleItemChainTypeAsync(item As LogItem) As Task(Of Boolean)
            ' Main becomes None, and every other chain type becomes Main. With a Nothing item,
            ' ChangeItemAsync returns False before the lambda runs, so item.ItemSequence is never
            ' touched.
            Dim chainType = If(item?.ChainType = LogItemChainTypeEnum.Main, LogItemChainTypeEnum.None, LogItemChainTypeEnum.Main)
            Return Await ChangeItemAsync(item, Function(log) log.SetItemChainTypeAsync(item.ItemSequence, chainType, True))
        End Function

        Public Async Function ChangeHighlitItemChainTypeAsync(chainType As LogItemChainTypeEnum) As Task(Of Boolean)
            Dim item = VisibleLogViewItems.HighlitItem
            ' A Nothing highlight is guarded in the same way by ChangeItemAsync.
            Return Await ChangeItemAsync(item, Function(log) log.SetItemChainTypeAsync(item.ItemSequence, chainType, True))
        End Function

        ''' <summary>Changes the item in the log, then shows its hour again.</summary>
        Private Async Function ChangeItemAsync(item As LogItem, change As Func(Of MyriadLog, Task(Of Boolean))) As Task(Of Boolean)
            Dim log = Me.Log
            If item Is Nothing OrElse log Is Nothing Then Return False
            ' The change runs only after the checks above, so its lambda can use item and log
            ' freely.
            Dim result = Await change(log)
            ' After a success the item's hour is read again and the item is highlighted by its
            ' Reference. A fully deleted item is no longer found, so nothing is highlighted. After
            ' a failure the view is left as it is.
            If result Then Await JumpToAsync(item.ItemSequence, 0)
            Return result
        End Function
#End Region

#Region " Tile "
        Public Sub ProcessUserLoggingOut() Implements IViewTile.ProcessUserLoggingOut
        End Sub

        Public Sub StartTile() Implements IViewTile.StartTile
            ' The command runs the jump asynchronously, so StartTile returns before the log has
            ' been read.
            If AutoJumpToNowOnStartup Then JumpToNowCommand.Execute(DelegateCommandCallerTypeEnum.DcctOther)
        End Sub

        Public Sub RestartTile() Implements IViewTile.RestartTile
            StartTile()
        End Sub

        Public Sub StopTile(unloading As Boolean) Implements IViewTile.StopTile
            ' _HourSequenceBase is kept, so after a restart with auto-jump off, next and previous
            ' hour still move from the last hour shown.
            VisibleLogViewItems.Clear()
        End Sub

        ''' <summary>Reads the station the tile is locked to (attribute lockToStationId).</summary>
        Public Function SetXml(x As XElement, layoutBasePath As String) As Boolean Implements IViewTile.SetXml
            Dim value = x?.Attribute("lockToStationId")?.Value
            ' A missing attribute, or no element, keeps the current lock. CInt throws on text that
            ' is not a number, and the function returns True in every other case.
            If value IsNot Nothing Then LockToStationId = CInt(value)
            Return True
        End Function

        Public Function GetXml() As XElement Implements IViewTile.GetXml
            ' An unlocked tile writes -1, which SetXml reads back as unlocked.
            Return New XElement("settings", New XAttribute("lockToStationId", LockToStationId))
        End Function
#End Region
    End Class
End Namespace
