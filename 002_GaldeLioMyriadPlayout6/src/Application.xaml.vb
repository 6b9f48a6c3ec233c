' Part of the playout application object: it answers the database layer's callback interface and
' raises property-change notifications for bound UI. Docked progress-bar requests from other
' layers are moved onto the UI dispatcher before they touch the log browse pane. The class also
' holds app-wide state such as licensing details, settings, station engines, input managers and
' command objects that views bind to. Tile events are routed here: SmartInfo display requests go
' to the matching SmartInfo engine, and preview requests go to either the preview window or a
' loaded playout player, depending on a preference.
Imports System.Data.SqlClient
Imports System.Threading
Imports System.Timers
Imports System.Windows
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Profile
Imports GaldeLio.Common6.Reporting
Imports GaldeLio.Common6.UI
Imports GaldeLio.Directory6
Imports GaldeLio.HardCoreClient6
Imports GaldeLio.Licensing6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.Reporting
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Policy
Imports GaldeLio.MyriadDatabaseCore6.SmartInfo
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.UI
Imports GaldeLio.MyriadPlayout6.Commands
Imports GaldeLio.MyriadPlayout6.Connections
Imports GaldeLio.MyriadPlayout6.Layouts
Imports GaldeLio.MyriadPlayout6.Midi
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.AutomatedDelivery
Imports GaldeLio.MyriadPlayoutCore6.SharedData
Imports GaldeLio.MyriadPlayoutCore6.UI
Imports GaldeLio.MyriadPlayoutCore6.UI.AutoPlayer
Imports GaldeLio.MyriadPlayoutCore6.UI.SmartInfo
Imports globalv6 = GaldeLio.MyriadCore6.GlobalModule
Imports PlaybackState = GaldeLio.MyriadMediaEngineCore6.PlaybackStates

Partial Public Class Application
    Inherits System.Windows.Application
    Implements GaldeLio.MyriadDatabaseCore6.IAppCallback
    Implements ComponentModel.INotifyPropertyChanged

    Public Const MYRIAD_DIRECTORY_APPNAME As String = "Myriad Playout v6"
    ''' <summary>
    ''' Passed as the product id inside LicensedAppDetails below.
    ''' </summary>
    Friend Const LICENSE_PRODUCTID As Integer = 10105
    Friend Const APPLICATION_SOFTWARETYPE As LocationInfo.SoftwareTypeEnum = LocationInfo.SoftwareTypeEnum.Playout
    Private Const PLAYOUT6_RAYGUN_APIKEY As String = "YOUR_RAYGUN_API_KEY"

    Public Sub New()
    End Sub

    Private _IsStarting As Boolean = True
    ''' <summary>
    ''' The setter is private, so only this class can change it, and PropertyChanged fires only on a
    ''' real change (True to False or back).
    ''' </summary>
    Public Property IsStarting As Boolean
        Get
            Return _IsStarting
        End Get
        Private Set(ByVal value As Boolean)
            If _IsStarting.Equals(value) = False Then
                _IsStarting = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Built once when the Application is constructed, from the product id constant and the
    ''' assembly's title and name.
    ''' </summary>
    Public ReadOnly LicensedAppDetails As New LicensedAppDetails With {
        .AppProductId = LICENSE_PRODUCTID,
        .ApplicationTitle = My.Application.Info.Title,
        .AppAssemblyName = My.Application.Info.AssemblyName}


    ''' <summary>
    ''' Reads the pane's current progress object on the application dispatcher and returns it; the
    ''' sender and style arguments are not used here.
    ''' </summary>
    Public Function RequestDockedProgressBar(sender As Object, style As GaldeLio.MyriadDatabaseCore6.IAppCallback.RequestProgressBarStyleEnum) As GaldeLio.Common6.ProgressClass Implements GaldeLio.MyriadDatabaseCore6.IAppCallback.RequestDockedProgressBar
        Return My.Application.Dispatcher.Invoke(Function()
                                                    Return _LogBrowsePane2.DockedProgressBarProgressInfo
                                                End Function)
    End Function

    ''' <summary>
    ''' A Nothing progress is ignored, so a caller cannot clear the bar through this path; clearing
    ''' goes through ReleaseDockedProgressBar.
    ''' </summary>
    Public Sub DisplayDockedProgressBar(sender As Object, progress As GaldeLio.Common6.ProgressClass) Implements GaldeLio.MyriadDatabaseCore6.IAppCallback.DisplayDockedProgressBar
        If progress IsNot Nothing Then
            MainPlayoutWindow.Dispatcher.Invoke(Sub()
                                                    _LogBrowsePane2.DockedProgressBarProgressInfo = progress
                                                End Sub)
        End If
    End Sub

    ''' <summary>
    ''' Clears the pane's progress object on the main window's dispatcher; any exception from that
    ''' invoke is caught and dropped, so the caller never sees it.
    ''' </summary>
    Public Sub ReleaseDockedProgressBar(sender As Object, progress As GaldeLio.Common6.ProgressClass) Implements GaldeLio.MyriadDatabaseCore6.IAppCallback.ReleaseDockedProgressBar
        If progress IsNot Nothing Then
            Try
                MainPlayoutWindow.Dispatcher.Invoke(Sub()
                                                        _LogBrowsePane2.DockedProgressBarProgressInfo = Nothing
                                                    End Sub)
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Returns the station's engine when the station id is registered and has an engine, otherwise
    ''' the application's default MediaEngine; e.g. an id absent from ActiveStations, or present
    ''' with a Nothing entry, falls back to the default.
    ''' </summary>
    Public Function GetMediaEngine(stationId As Integer) As MyriadMediaEngineCore6.MediaEngine
        Dim me1 As MediaEngine = Nothing
        If ActiveStations.ContainsKey(stationId) Then
            ' The null-conditional covers a registered key whose ActiveStationInfo is Nothing.
            me1 = ActiveStations(stationId)?.MediaEngine
        End If
        If me1 Is Nothing Then me1 = MediaEngine
        Return me1
    End Function

    Private _OpenReportItemDelegate As GaldeLio.MyriadDatabaseCore6.IAppCallback.OpenReportItemMethod
    Public ReadOnly Property OpenReportItemDelegate As GaldeLio.MyriadDatabaseCore6.IAppCallback.OpenReportItemMethod _
                    Implements GaldeLio.MyriadDatabaseCore6.IAppCallback.OpenReportItemDelegate
        Get
            ' Bound lazily on first read and then cached, so every later read returns the same
            ' delegate instance.
            If _OpenReportItemDelegate Is Nothing Then _OpenReportItemDelegate = AddressOf ReportManagement.OpenReportItemHandlerAsync
            Return _OpenReportItemDelegate
        End Get
    End Property

    Friend ReadOnly Property XKeysManager As XKeysManager
        Get
            Return _XKeysManager
        End Get
    End Property

    Friend ReadOnly Property MidiManager As MidiManager
        Get
            Return _MidiManager
        End Get
    End Property

    Private _XKeysManager As XKeysManager
    Private _MidiManager As MidiManager

    Private _MixerInterface As GaldeLio.MyriadPlayoutCore6.MixerInterface

    ''' <summary>
    ''' Unlike IsStarting and SmartInfoEngines, assigning this raises no property-change
    ''' notification.
    ''' </summary>
    Public Property MixerInterface As GaldeLio.MyriadPlayoutCore6.MixerInterface
        Get
            Return _MixerInterface
        End Get
        Set(ByVal value As GaldeLio.MyriadPlayoutCore6.MixerInterface)
            _MixerInterface = value
        End Set
    End Property


    'LogViewJumpHome command
    Private _LogViewJumpHomeCommand As New Prism.Commands.DelegateCommand(AddressOf LogViewJumpHome)
    Public ReadOnly Property LogViewJumpHomeCommand As Prism.Commands.DelegateCommand
        Get
            Return _LogViewJumpHomeCommand
        End Get
    End Property

    ''' <summary>
    ''' Runs JumpToNowCommand, tagged as a menu caller, on every LogView tile in the active layout;
    ''' tiles whose view is Nothing are skipped by the null-conditional.
    ''' </summary>
    Private Sub LogViewJumpHome()
        Dim slv As List(Of Layouts.Tile) = MainPlayoutWindow.LayoutManager.ActiveLayout.AllTilesOfViewType(Of LogView)
        For Each tile As Layouts.Tile In slv
            CType(tile?.View, LogView)?.JumpToNowCommand.Execute(DelegateCommandCallerTypeEnum.Menu)
        Next
    End Sub

    Private _RecordIntoPersonalRangeCommand As New Prism.Commands.DelegateCommand(AddressOf RecordIntoPersonalRangeAsync)
    Public ReadOnly Property RecordIntoPersonalRangeCommand As Prism.Commands.DelegateCommand
        Get
            Return _RecordIntoPersonalRangeCommand
        End Get
    End Property


    Private _SmartInfoEngines As GaldeLio.MyriadDatabaseCore6.SmartInfo.SmartInfoEngines
    Public Property SmartInfoEngines As GaldeLio.MyriadDatabaseCore6.SmartInfo.SmartInfoEngines
        Get
            Return _SmartInfoEngines
        End Get
        Private Set(ByVal value As GaldeLio.MyriadDatabaseCore6.SmartInfo.SmartInfoEngines)
            ' When the current value is Nothing the assignment and notification always happen,
            ' even if the new value is also Nothing; otherwise they happen only when Equals
            ' reports a difference.
            If _SmartInfoEngines Is Nothing OrElse Not _SmartInfoEngines.Equals(value) Then
                _SmartInfoEngines = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    Private IsFirstRun As Boolean = False
    Private _IsShutdown As Boolean
    Friend LiveScriptWindowLastPosition As Rect
    Private _PlayoutSettings As PlayoutSettings
    Friend _IsAzureStation As Boolean
    Private _EngineType As GaldeLio.MyriadMediaEngineCore6.MediaEngine.PlayerTypeEnum
    Private _SharedCallbackHostGrpcServer As Grpc.Core.Server
    ''' <summary>
    ''' Each media-player command takes the target MediaPlayerBase as its command parameter and
    ''' passes it to the matching handler.
    ''' </summary>
    Public MediaPlayerPlayPauseToggleCommand As New Prism.Commands.DelegateCommand(Of MediaPlayerBase)(AddressOf MediaPlayerPlayPauseToggle)
    Public MediaPlayerPlayCommand As New Prism.Commands.DelegateCommand(Of MediaPlayerBase)(AddressOf MediaPlayerPlay)
    Public MediaPlayerPauseCommand As New Prism.Commands.DelegateCommand(Of MediaPlayerBase)(AddressOf MediaPlayerPause)
    Public MediaPlayerReCueCommand As New Prism.Commands.DelegateCommand(Of MediaPlayerBase)(AddressOf MediaPlayerReCue)
    Public MediaPlayerCloseCommand As New Prism.Commands.DelegateCommand(Of MediaPlayerBase)(AddressOf MediaPlayerClose)
    Friend WithEvents SparkleHandler As NetSparkleUpdater.SparkleUpdater
    Private _AutoPlayerViewModel As AutoPlayerViewModel
    Private _MainPlayoutWindow As MainWindow
    Private ReadOnly _AllMainWindows As New List(Of IMainWindowBasic)
    Private _LayoutManager As Layouts.LayoutManager
    Friend MediaPreviewWindowLastPosition As Rect
    Friend CmdLineSilent As Boolean = False
    Friend SuppressApplicationMessageBoxes As Boolean = False
    Friend AppMetrics As New Metrics(Me, False)
    Public Shared ProfileDescription As GaldeLio.Common6.ProfileDescription
    Public Shared ProfileName As String
    Friend SplashIsTopMost As Boolean = True
    Private _LastDebugCleanupDateUtc As Date
    Private _LastDirectoryHousekeepingDateUtc As Date
    ''' <summary>
    ''' Fixed at one hour.
    ''' </summary>
    Private ReadOnly STATS_INTERVAL As TimeSpan = TimeSpan.FromHours(1)
    Private _SendStatsInProgress As Boolean = False
    Private _AllowedFeatures As New AllowedFeaturesClass
    Private _ActiveStations As New ObservableDictionary(Of Integer, ActiveStationInfo)
    Private ReadOnly _ActiveTiles As New List(Of IViewTile)
    Private _EventNotifier As New GaldeLio.MyriadDatabaseCore6.EventNotifier

    ''' <summary>
    ''' Three gates must pass before any engine is used: the SmartInfo feature is licensed, engines
    ''' exist, and either AlwaysLoadInformation is set or the active layout shows at least one
    ''' SmartInfoView tile.
    ''' </summary>
    Private Sub DisplaySmartInfoEventHandler(sender As IViewTileSmartInfoSource, e As IViewTileSmartInfoSource.DisplaySmartInfoItemEventArgs)
        DLog()
        If AllowedFeatures.SmartInfo = False Then
            DLog("SmartInfo feature disabled")
            Exit Sub
        End If
        If SmartInfoEngines Is Nothing Then
            DLog("No Smart Info Engine")
            Exit Sub
        End If
        ' This skips loading work when nothing would display it, unless the settings ask for
        ' information to be loaded regardless.
        If PlayoutSettings.SmartInfo.AlwaysLoadInformation = False AndAlso MainPlayoutWindow.LayoutManager.ActiveLayout.AllTilesOfViewType(Of SmartInfoView).Count = 0 Then
            DLog("No Smart Info Tiles visible")
            Exit Sub
        End If
        ' The engine is chosen by the event's engine index and station id, and CmdLineSilent is
        ' passed along.
        Dim engine As SmartInfoEngine = SmartInfoEngines.GetEngine(e.EngineIndex, e.StationId, CmdLineSilent)
        ' The item's type is tested in order: a media item view model, a log item view model, a
        ' QaeBaseItem, then a bare LogItem. The first match is displayed and the method returns.
        Dim mivm As MediaItemViewModel = TryCast(e.Item, MediaItemViewModel)
        If mivm IsNot Nothing Then
            engine.DisplayMediaItem(mivm.MediaItem)
            DLog("Displayed MediaItemVM")
            Return
        End If
        Dim livm As LogItemViewModel = TryCast(e.Item, LogItemViewModel)
        If livm IsNot Nothing Then
            engine.DisplayLogItem(e.StationId, livm.LogItem, Nothing)
            DLog("Displayed LogItemVM")
            Return
        End If
        Dim qaei As QaeBaseItem = TryCast(e.Item, QaeBaseItem)
        If qaei IsNot Nothing Then
            engine.DisplayLogItem(e.StationId, qaei.LogItem, Nothing)
            DLog("Displayed LogItemVM")
            Return
        End If
        Dim li As LogItem = TryCast(e.Item, LogItem)
        If li IsNot Nothing Then
            engine.DisplayLogItem(e.StationId, li, Nothing)
            DLog("Displayed LogItem")
            Return
        End If
        ' Reached only when the item matched none of the types above, including a Nothing item, so
        ' the engine's display is cleared instead of showing stale data.
        engine.ClearDisplay()
        DLog()
    End Sub

    Friend Sub PreviewMediaItemHandler(sender As Object, e As GaldeLio.MyriadDatabaseCore6.IViewTileMediaPreviewSource.PreviewMediaItemEventArgs)
        DLog()
        ' A missing argument becomes a request with no media for the first active station; e.g. if
        ' GetFirstActiveStationId gives -1, Max makes it station 0.
        If e Is Nothing Then e = New IViewTileMediaPreviewSource.PreviewMediaItemEventArgs(ModGeneral.Max(GetFirstActiveStationId, 0), 0)
        ' Negative station ids are clamped to 0 before the work is queued.
        If e.StationId < 0 Then e.StationId = 0
        ' The body is queued on the dispatcher, so the closing DLog can run before the window or
        ' player work has happened.
        DispatchService.InvokeAsync(Sub()
                                        ' Missing settings or preferences count the same as the
                                        ' preference being off, so the preview window is the
                                        ' default target.
                                        If My.Application.PlayoutSettings?.GeneralPreferences Is Nothing OrElse My.Application.PlayoutSettings.GeneralPreferences.PreviewClickLoadsAsPrimary = False Then
                                            'send to preview player
                                            Dim mediaPreviewWindow As MediaPreviewWindow = MediaPreviewWindow.AnyMainWindow
                                            Dim mpt As MediaPreviewView = mediaPreviewWindow?.MediaPreviewControl
                                            If mpt IsNot Nothing Then
                                                mediaPreviewWindow.Show()
                                                mediaPreviewWindow.Activate()
                                                mpt.StationId = e.StationId
                                                ' A MediaId of 0 or less only shows the window and
                                                ' sets its station, without loading an item.
                                                If e.MediaId > 0 Then mediaPreviewWindow.DisplayItemAsync(e.MediaId)
                                            End If
                                        Else
                                            'send to first loaded player
                                            My.Application.MainPlayoutWindow.LayoutManager.LoadContentToExistingPlayoutPlayer(Nothing, String.Empty, e.Item)
                                        End If
                                    End Sub)
        DLog()
    End Sub

End Class
