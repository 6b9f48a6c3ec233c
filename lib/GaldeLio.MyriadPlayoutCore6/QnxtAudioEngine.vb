Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6.Connections.MyriadNetwork
Imports GaldeLio.MyriadPlayoutCore6.Hardware
Imports Prism.Commands

Namespace GaldeLio.MyriadPlayoutCore6
    ''' <summary>
    ''' A station's audio engine: it plays the station's log in the media engine's players, item
    ''' after item, as its mode (auto, manual, standby, frozen, stop) says, and tells the program,
    ''' the outside connections and the splits what plays now and next.
    ''' </summary>
    Partial Public Class QnxtAudioEngine
        Inherits QaeBase

        Public Enum QaeGoReasonEnum
            AutoDefault
            Command
            LegacyCommand
            HardwareEvent
            WebSocket
            Api
        End Enum

        Public Enum UpdateReasonEnum
            ItemComplete
            MediaEngine
            MediaEngineNowPlayingItem
            PlanInfoChanged
        End Enum

        ''' <summary>How a smart transfer of the log's playback to another location stands.</summary>
        Public Enum TransferStatusEnum
            None
            Requested
            Completed
        End Enum

        Public Class ModeChangedEventArgs
            Inherits EventArgs

            Public Sub New(oldMode As DbCoreShared.QaeModeEnum, newMode As DbCoreShared.QaeModeEnum)
                Me.OldMode = oldMode
                Me.NewMode = newMode
            End Sub

            Public ReadOnly Property OldMode As DbCoreShared.QaeModeEnum
            Public ReadOnly Property NewMode As DbCoreShared.QaeModeEnum
        End Class

        Public Event ModeChangedEvent(sender As QnxtAudioEngine, e As ModeChangedEventArgs)
        Public Event GoPressedEvent(sender As QnxtAudioEngine, goReason As QaeGoReasonEnum)
        Public Event ActiveItemPromotedEvent(sender As QnxtAudioEngine, e As QaeItemEventArgs)
        Public Event ItemCompletedEvent(sender As QnxtAudioEngine, e As QaeItemEventArgs)
        Public Event ActiveItemLogItemUpdatedEvent(sender As QnxtAudioEngine, e As QaeItemEventArgs)
        Public Event CurrentItemPositionChanged(sender As QaeBaseItem, e As QaeItemPositionUpdate)
        Public Event QaeStateTimingUpdated As EventHandler
        Public Event LogPlaybackTransferred(sender As QnxtAudioEngine, destLocationId As Integer)

        Private ReadOnly _SplitManager As ISplitManager
        Private ReadOnly _ExternalConnections As List(Of MyriadConnectionBase)
        Private ReadOnly _HardwareManager As HardwareManager
        Private ReadOnly _CommandProcessor As Commands.ProcessorBase

        Public Sub New(database As MyriadDatabase, mediaEngine As MediaEngine, splitManager As ISplitManager, externalConnections As List(Of MyriadConnectionBase), hardwareManager As HardwareManager, commandProcessor As Commands.ProcessorBase)
            Me.MyriadDatabase = database
            Me.MediaEngine = mediaEngine
            _SplitManager = splitManager
            _ExternalConnections = If(externalConnections, New List(Of MyriadConnectionBase))
            _HardwareManager = hardwareManager
            _CommandProcessor = commandProcessor
            ChangeModeCommand = New DelegateCommand(Of DbCoreShared.QaeModeEnum)(Sub(mode) ChangeModeAsync(New IQae.ChangeModeParams With {.StartSequence = CurrentStartSequence, .NewMode = mode, .Reason = IQae.ChangeModeReasonEnum.Command, .SilentMode = True}))
            DumpItemCommand = New DelegateCommand(Of QaeBaseItem)(Sub(item) DumpItemAsync(ActiveItems.GetAllItems().IndexOf(item), DumpTypeEnum.Normal, True))
            ToggleItemChainTypeCommand = New DelegateCommand(Of QaeBaseItem)(Sub(item) ToggleItemChainTypeAsync(item))
            RecalculateTimingCommand = New DelegateCommand(AddressOf RecalculateTiming)
        End Sub

        Public ReadOnly Property MyriadDatabase As MyriadDatabase
        Public ReadOnly Property MediaEngine As MediaEngine
        Public Property AppCallback As IAppCallback
        Public Property PlayoutSettings As PlayoutSettingsCore
        Public Property SharedSettings As SharedSettings
        Public Property ForceQaeMode As Boolean

        ''' <summary>The log item last highlighted in a log view; the log starts there when not running.</summary>
        Public Property LastHighlightedLogItemSequence As LogItemSequence
        Public Property TransferStatus As TransferStatusEnum
        ''' <summary>True while the station's log can't be read from the database.</summary>
        Public Property HasDatabaseConnectionIssue As Boolean

        Private ReadOnly _MetricsWatcher As New Metrics.ObjectWatcher(Me)

        ''' <summary>Tracks the engine's mode and whether it runs, with the shared properties; a summary adds the number of active items.</summary>
        Public Sub SendMetrics(isSummary As Boolean, sharedProperties As Dictionary(Of String, String))
            Dim properties = If(sharedProperties Is Nothing, New Dictionary(Of String, String), New Dictionary(Of String, String)(sharedProperties))
            properties("qaeMode") = QaeState.Mode.ToString()
            properties("qaeIsRunning") = QaeState.IsRunning.ToString()
            If isSummary Then properties("qaeActiveItemsCount") = ActiveItems.ItemsCount.ToString()
            _MetricsWatcher.TrackEvent("QaeMetrics", properties)
        End Sub

        Private _StationId As Integer = -1
        ''' <summary>The station whose log is played; setting it takes the station's shared log.</summary>
        Public Property StationId As Integer
            Get
                Return _StationId
            End Get
            Set(value As Integer)
                _StationId = value
                FullLog = MyriadDatabase?.GetSharedPlayoutLog(value, True)
            End Set
        End Property

        Public Property FullLog As MyriadLog

        Public ReadOnly Property Log As MyriadLog
            Get
                Return FullLog
            End Get
        End Property

        ''' <summary>The station's on-air control, kept by its log.</summary>
        Public ReadOnly Property OnAirControl As OnAirControl
            Get
                Return FullLog?.OnAirControl
            End Get
        End Property
    End Class
End Namespace
