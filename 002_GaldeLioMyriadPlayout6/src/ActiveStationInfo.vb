' Holds one station's live playout state: its database, station details, media engine, log, on-air
' control, audio engine link and auto-scheduling fields, each exposed as a property that raises
' PropertyChanged when its value changes. Clearing the database tears down the state that depends
' on it, including the log, on-air control, audio engine, auto player context and local split
' player. Media engine play, stop and section-position events are turned into current log item
' overrides, which are then pushed out through the audio engine's now-playing update. Log hour
' changes and log replacement both refresh the scheduled-until caption.
#Region "Imports"
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Threading
Imports Prism.Commands
Imports GaldeLio.Common6

Imports GaldeLio.Common6.Metrics
Imports GaldeLio.Common6.UI
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Stations
Imports GaldeLio.MyriadDatabaseCore6.Stations.UI
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayout6.Connections
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.AutoPlayer
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6.Connections.Aiscential.SplitConnection
Imports GaldeLio.MyriadPlayoutCore6.Connections.MyriadNetwork
Imports GaldeLio.MyriadPlayoutCore6.Hardware
Imports GaldeLio.MyriadPlayoutCore6.Splits
#End Region

Partial Public Class ActiveStationInfo
    Implements INotifyPropertyChanged

#Region "Events"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' CallerMemberName fills propName with the calling member's name, but the setters here pass
    ''' NameOf explicitly, so the name stays correct if the call is moved out of a property.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(<Runtime.CompilerServices.CallerMemberName> Optional propName As String = "")
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

#End Region

#Region "Methods"

#Region "Properties"

    Public AppCallback As IAppCallback

    ''' <summary>
    ''' Stores the last time an enabler code renewal has failed.
    ''' </summary>
    ''' <returns>Returns the last time the enabler code failed - this stops too minumum automated updates from occuring if a problems updates.</returns>
    Private _LastEnablerCodeRenewalFailedUtc As Date?

    Private _MyriadDatabase As MyriadDatabase
    ''' <summary>
    ''' The guard below also passes when both the old and the new value are Nothing, so setting
    ''' Nothing twice repeats the teardown and raises PropertyChanged again.
    ''' </summary>
    Public Property MyriadDatabase() As MyriadDatabase
        Get
            Return _MyriadDatabase
        End Get
        Set(value As MyriadDatabase)
            If _MyriadDatabase Is Nothing OrElse Not _MyriadDatabase.Equals(value) Then
                _MyriadDatabase = value
                If _MyriadDatabase Is Nothing Then
                    ' Cancel can throw, for example ObjectDisposedException on a disposed source;
                    ' the exception is swallowed so the rest of the teardown still runs.
                    Try
                        'Cancel any reminders
                        If AutoScheduleAheadCTS IsNot Nothing Then AutoScheduleAheadCTS.Cancel()
                    Catch ex As Exception
                        'don't let anything happen here.
                    End Try
                    MyriadLog = Nothing
                    ' Cleared explicitly because the MyriadLog setter only assigns OnAir when the
                    ' new log is a MyriadLog, and Nothing is not, so clearing the log alone would
                    ' leave the old on-air control attached.
                    OnAir = Nothing
                    Qae = Nothing

                    ' The context is copied to a local so that the property can be set to Nothing
                    ' before anything else is done with the old instance.
                    Dim tmpAutoPlayerContext = AutoPlayerContext
                    If tmpAutoPlayerContext IsNot Nothing Then
                        AutoPlayerContext = Nothing
                        Task.Run(Async Function()
                                     tmpAutoPlayerContext = Nothing
                                 End Function)
                    End If

                    ' The application-wide auto player view model is detached from the cleared
                    ' context so it no longer points at this station's old auto player.
                    If My.Application.AutoPlayerViewModel IsNot Nothing Then My.Application.AutoPlayerViewModel.Context = Nothing
                    LocalSplitPlayer = Nothing
                End If
                NotifyPropertyChanged(NameOf(MyriadDatabase))
            End If
        End Set
    End Property

    Private _StationInfo As StationInfo
    Public Property StationInfo() As StationInfo
        Get
            Return _StationInfo
        End Get
        Friend Set(value As StationInfo)
            ' As with the other setters, Equals decides whether a change occurred; an equal but
            ' different instance is not stored and raises no notification.
            If _StationInfo Is Nothing OrElse Not _StationInfo.Equals(value) Then
                _StationInfo = value
                NotifyPropertyChanged(NameOf(StationInfo))
            End If
        End Set
    End Property

    Private _StationInfoViewModel As StationInfoViewModel
    Public Property StationInfoViewModel() As StationInfoViewModel
        Get
            Return _StationInfoViewModel
        End Get
        Set(value As StationInfoViewModel)
            If _StationInfoViewModel Is Nothing OrElse Not _StationInfoViewModel.Equals(value) Then
                _StationInfoViewModel = value
                NotifyPropertyChanged(NameOf(StationInfoViewModel))
            End If
        End Set
    End Property



    Private _StationRecentInformation As StationRecentInformation
    Public Property StationRecentInformation() As StationRecentInformation
        Get
            ' Lazily created, so the getter never returns Nothing; after the property is set to
            ' Nothing, the next read creates a fresh instance without raising PropertyChanged.
            If _StationRecentInformation Is Nothing Then _StationRecentInformation = New StationRecentInformation
            Return _StationRecentInformation
        End Get
        Set(value As StationRecentInformation)
            If _StationRecentInformation Is Nothing OrElse Not _StationRecentInformation.Equals(value) Then
                _StationRecentInformation = value
                NotifyPropertyChanged(NameOf(StationRecentInformation))
            End If
        End Set
    End Property


    ''' <summary>
    ''' WithEvents makes the Handles clauses below follow the field: assigning a new engine unhooks
    ''' the old one's handlers and hooks the new one.
    ''' </summary>
    Private WithEvents _MediaEngine As MediaEngine
    Public Property MediaEngine() As MediaEngine
        Get
            Return _MediaEngine
        End Get
        Set(value As MediaEngine)
            If _MediaEngine Is Nothing OrElse Not _MediaEngine.Equals(value) Then
                _MediaEngine = value

                NotifyPropertyChanged(NameOf(MediaEngine))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Works only when e.LogReference is 0, i.e. the item did not come from a log entry. For those
    ''' items it keeps the current log item override for the player in step with playback, and calls
    ''' UpdateNowPlayingInformationAsync only when the override call reports a change.
    ''' </summary>
    Private Sub _MediaEngine_ActionEvent(sender As MediaEngine, player As MediaPlayerBase, e As MediaPlayerState.PlayerEventArgs) Handles _MediaEngine.ActionEvent
        'IMPORTANT: If you need to add any code specific to this method, please review the QnxtAudioEngine2 MediaEngine_ActionEvent code - there is duplicated code there which needs to execute & may have already been added there instead of here.
        Select Case e.Action
            Case MediaPlayerState.PlayerEventArgs.ActionEnum.Play
                ' Only a station whose on-air control is the controller marks the player as having
                ' been on air.
                If OnAir IsNot Nothing AndAlso OnAir.IsController Then
                    player.HasEverBeenOnAir = True
                End If

                ' The item is sent only for a non-preview player set to AlwaysSendToOcp and whose
                ' item type has OcpSendIfCurrent; missing type details count as False.
                If e.LogReference = 0 AndAlso _Qae IsNot Nothing AndAlso MyriadLog?.StationSettings IsNot Nothing AndAlso player?.State?.MediaItem IsNot Nothing AndAlso player?.Settings IsNot Nothing AndAlso Not player.PreviewMode AndAlso player.Settings.AlwaysSendToOcp AndAlso (MyriadLog.StationSettings.GetMyriadItemTypeDetails(player.State.MediaItem.ItemType)?.OcpSendIfCurrent).GetValueOrDefault(False) Then
                    Dim li = MyriadLog.GetNewLogItemFromMediaItem(player.State.MediaItem)
                    If li IsNot Nothing Then
                        ' The start time is the player's first play start, not the current time,
                        ' so a resumed item keeps its original start.
                        li.EstimatedStartDateTimeUtc = player.FirstPlayStartDate

                        If MyriadConnectionBase.SetCurrentLogItemOverride(player, _Qae.MyriadDatabase, _Qae.StationId, li) Then
                            _Qae.UpdateNowPlayingInformationAsync(True, False, QnxtAudioEngine.UpdateReasonEnum.MediaEngine)
                        End If
                    End If
                End If
            Case MediaPlayerState.PlayerEventArgs.ActionEnum.Stop
                ' The override is cleared on stop, and listeners are refreshed only when the clear
                ' call returns True.
                If e.LogReference = 0 AndAlso _Qae IsNot Nothing AndAlso (player?.Settings?.AlwaysSendToOcp).GetValueOrDefault() AndAlso MyriadConnectionBase.ClearCurrentLogItemOverride(player, _Qae.StationId) Then _Qae.UpdateNowPlayingInformationAsync(True, False, QnxtAudioEngine.UpdateReasonEnum.MediaEngine)
            Case MediaPlayerState.PlayerEventArgs.ActionEnum.CurrentSectionPositionChanged
                If e.LogReference = 0 AndAlso MyriadLog?.StationSettings IsNot Nothing Then
                    ' NewValue encodes an index into NowPlayingItems across two ranges. Inside the
                    ' 0To999 range the offset from its start selects the current item, so
                    ' 0To999Start + 2 gives index 2. Any other value is taken as an offset from
                    ' 1000PlusStart and clears the current item instead.
                    Dim parameter As MediaItemTimingPositionNotificationEnum = CType(e.NewValue, MediaItemTimingPositionNotificationEnum)
                    Dim currentSectionStartNotificationParameter As Integer
                    If IsInRange(Val(parameter), MediaItemTimingPositionNotificationEnum.CurrentSectionNowPlayingItemTimes0To999Start, MediaItemTimingPositionNotificationEnum.CurrentSectionNowPlayingItemTimes0To999End) Then
                        currentSectionStartNotificationParameter = parameter - MediaItemTimingPositionNotificationEnum.CurrentSectionNowPlayingItemTimes0To999Start
                    Else
                        currentSectionStartNotificationParameter = parameter - MediaItemTimingPositionNotificationEnum.CurrentSectionNowPlayingItemTimes1000PlusStart
                    End If

                    Dim nowPlayingItems = player?.State?.MediaItem?.NowPlayingItems?.ToList()
                    ' The index must fall within the list; with 4 items, index 3 is the last
                    ' accepted value.
                    If HasItems(nowPlayingItems) AndAlso currentSectionStartNotificationParameter <= (nowPlayingItems.Count - 1) Then
                        'Create a timing positions notification
                        Dim logItemPlaceholder = MyriadLog?.GetNewLogItemFromMediaItem(player.State.MediaItem)
                        ' Without a placeholder built from the media item there is nothing to
                        ' copy, so the event is dropped with no update.
                        If logItemPlaceholder Is Nothing Then Exit Select

                        Dim logItem As LogItem = Nothing
                        Dim otherLogItems As List(Of LogItem) = Nothing
                        Dim nowPlayingItem = nowPlayingItems(currentSectionStartNotificationParameter)

                        'Update LogItem with current now playing item
                        If IsInRange(Val(parameter), MediaItemTimingPositionNotificationEnum.CurrentSectionNowPlayingItemTimes0To999Start, MediaItemTimingPositionNotificationEnum.CurrentSectionNowPlayingItemTimes0To999End) Then
                            ' Each log item is a deep copy, so changing it leaves the placeholder
                            ' unchanged as the template for the later items.
                            logItem = logItemPlaceholder?.DeepCopy()
                            If logItem Is Nothing Then Exit Select

                            With logItem
                                .ItemType = nowPlayingItem.ItemType
                                .ItemTitle = nowPlayingItem.ItemTitle
                                ' The title comes from the now-playing item as text, so the
                                ' placeholder's title id is cleared so it cannot stay attached to
                                ' the wrong title.
                                .ItemTitleId = Nothing
                                .Artists.Clear()
                                If nowPlayingItem.Artists IsNot Nothing AndAlso nowPlayingItem.Artists.Count > 0 Then
                                    For Each itm In nowPlayingItem.Artists
                                        .AddArtist(Nothing, itm)
                                    Next
                                End If
                                .EstimatedStartDateTimeUtc = Date.UtcNow
                                ' The length is forced to the now-playing item's own length, not
                                ' the whole media item's.
                                .ForceMainLength = nowPlayingItem.Length
                            End With
                        Else 'Clear currently playing log item
                            ' In the 1000Plus range a blank LogItem is set as the override, which
                            ' clears what is shown as currently playing.
                            logItem = New LogItem
                        End If

                        'Update log items for any future NowPlayingItems
                        otherLogItems = New List(Of LogItem)
                        ' Skip(index + 1) leaves the items after the current one; it is empty when
                        ' the current item is the last.
                        Dim otherNowPlayingItemsToAdd = nowPlayingItems.Skip(currentSectionStartNotificationParameter + 1)
                        If otherNowPlayingItemsToAdd.Any Then
                            For Each itm In otherNowPlayingItemsToAdd
                                Dim otherLogItem As LogItem = logItemPlaceholder?.DeepCopy()
                                If otherLogItem Is Nothing Then Continue For
                                With otherLogItem
                                    .ItemType = itm.ItemType
                                    .ItemTitle = itm.ItemTitle
                                    .ItemTitleId = Nothing
                                    .Artists.Clear()
                                    If itm.Artists IsNot Nothing AndAlso itm.Artists.Count > 0 Then
                                        For Each itm1 In itm.Artists
                                            .AddArtist(Nothing, itm1)
                                        Next
                                    End If
                                    If player?.State IsNot Nothing Then
                                        ' Start is estimated from the item's offset minus time
                                        ' already played: Start 3:00 with 1:00 played gives now +
                                        ' 2:00.
                                        .EstimatedStartDateTimeUtc = Date.UtcNow + (itm.Start - player.State.PlayedTimeActual)
                                    End If
                                End With
                                otherLogItems.Add(otherLogItem)
                            Next
                        End If

                        If _Qae IsNot Nothing AndAlso MyriadConnectionBase.SetCurrentLogItemOverride(player, _Qae.MyriadDatabase, _Qae.StationId, logItem) Then _Qae.UpdateNowPlayingInformationAsync(True, False, QnxtAudioEngine.UpdateReasonEnum.MediaEngineNowPlayingItem)
                    End If
                End If


        End Select
    End Sub
    Private Sub _MediaEngine_EngineDisconnectedEvent(mediaEngine As MediaEngine, engineType As MediaEngine.PlayerTypeEnum) Handles _MediaEngine.EngineDisconnectedEvent
    End Sub
    Private Sub _MediaEngine_EngineMediaPlayersConfigurationUpdatedEvent(sender As MediaEngine, e As EventArgs) Handles _MediaEngine.EngineMediaPlayersConfigurationUpdatedEvent
        ' Relies on StationInfo being set, since its StationId identifies the station to the
        ' shared web service host.
        My.Application.SharedWebServiceHost.SendMediaPlayersConfigurationUpdated(StationInfo.StationId)
    End Sub

    Private WithEvents _MyriadLog As ILog
    Public Property MyriadLog() As ILog
        Get
            Return _MyriadLog
        End Get
        Private Set(value As ILog)
            ' A change in the log also refreshes the scheduled-until caption, so the caption
            ' follows the log that is now assigned.
            If _MyriadLog Is Nothing OrElse Not _MyriadLog.Equals(value) Then
                _MyriadLog = value
                ' Only a concrete MyriadLog supplies an on-air control; another ILog
                ' implementation leaves OnAir as it was.
                If _MyriadLog IsNot Nothing AndAlso TypeOf _MyriadLog Is MyriadLog Then
                    OnAir = DirectCast(_MyriadLog, MyriadLog).OnAirControl
                End If
                UpdateScheduledUntilCaption()
                NotifyPropertyChanged(NameOf(MyriadLog))
            End If
        End Set
    End Property
    ''' <summary>
    ''' New or removed log hours can move the last scheduled sequence, so the caption is rebuilt.
    ''' </summary>
    Private Sub MyriadLog_HoursChangedEvent(sender As ILog, e As EventArgs) Handles _MyriadLog.HoursChangedEvent
        UpdateScheduledUntilCaption()
    End Sub

    Public ReadOnly Property UpdateScheduledUntilCaptionCommand() As DelegateCommand
        Get
            Return _UpdateScheduledUntilCaptionCommand
        End Get
    End Property
    ''' <summary>
    ''' Always True, so the command can be executed at any time.
    ''' </summary>
    Private Function CanUpdateScheduledUntilCaption() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Gets the text for the scheduled until UI label - shows the user until what time(s)/date(s) the playout system has scheduled all audio playout
    ''' </summary>
    Private Sub UpdateScheduledUntilCaption()
        ' With no log, the caption shows the not-applicable initials text.
        If _MyriadLog Is Nothing Then
            ScheduledUntilCaption = My.Resources.GeneralResources.NotApplicableInitialsText
        Else
            Dim lastSeq = _MyriadLog.ReadLastSequence()
            ' A sequence base of 0 or less means no scheduled hour exists.
            If lastSeq.SequenceBase > 0 Then
                Dim UtcTime = LogItemSequence.GetUtcDateTimeFromSequenceBase(lastSeq.SequenceBase)
                Dim LocalTime = UtcTime.ToLocalTime
                ' The sequence base marks the start of the last scheduled hour; adding one hour
                ' and taking away one second gives the last second of that hour, so an hour
                ' starting at 14:00 local shows 14:59:59.
                LocalTime = LocalTime.AddHours(1)
                LocalTime = LocalTime.AddSeconds(-1)
                ' "F" is the full date and long time pattern of the current culture.
                ScheduledUntilCaption = LocalTime.ToString("F")
            Else
                ScheduledUntilCaption = My.Resources.DatabaseResources.NoScheduledLogsAvailableWithBracketsText
            End If
        End If
    End Sub

    Public Property ScheduledUntilCaption() As String
        Get
            Return _ScheduledUntilCaption
        End Get
        Set(value As String)
            ' String Equals is an ordinal, case-sensitive comparison, so a change in case alone
            ' counts as a new caption.
            If _ScheduledUntilCaption Is Nothing OrElse Not _ScheduledUntilCaption.Equals(value) Then
                _ScheduledUntilCaption = value
                NotifyPropertyChanged(NameOf(ScheduledUntilCaption))
            End If
        End Set
    End Property

    Private WithEvents _Qae As QnxtAudioEngine
    Public Property Qae() As QnxtAudioEngine
        Get
            Return _Qae
        End Get
        Set(ByVal value As QnxtAudioEngine)
            If _Qae Is Nothing OrElse Not _Qae.Equals(value) Then
                _Qae = value
                ' The web service host gets the engine only if it has none yet; a later engine, or
                ' Nothing, does not replace the one it already holds.
                If _Qae IsNot Nothing AndAlso _WebServiceHost IsNot Nothing Then
                    If _WebServiceHost.Qae Is Nothing Then _WebServiceHost.Qae = Me.Qae
                End If
                NotifyPropertyChanged(NameOf(Qae))
            End If
        End Set
    End Property


    ''' <summary>
    ''' Last item reference and section seen from the audio engine, kept so a change can be detected
    ''' against the previous value.
    ''' </summary>
    Private _LastQaeItemReference As Integer
    Private _LastQaeItemCurrentSection As MediaPlayerState.CurrentSectionEnum

    Private _AutoPlayerContext As AutoPlayerContext

    Private WithEvents _LocalSplitPlayer As LocalSplitPlayer

    ''' <summary>
    ''' Cancelled when the database is cleared, so pending schedule-ahead work for the old database
    ''' stops.
    ''' </summary>
    Private AutoScheduleAheadCTS As CancellationTokenSource
    Private _ScheduleAheadNextCheckUtc As Date

    Private _AutoScheduleStatus As AutoScheduleStatusEnum

    Private _AutoScheduleStartCountDownCaption As String

    Private _AutoSchedulingProgress As ProgressClass

    Private _IsAutoSchedulingProgressVisible As Boolean

    ''' <summary>
    ''' WithEvents fields such as this one attach their Handles clauses when assigned and detach
    ''' them when replaced.
    ''' </summary>
    Private WithEvents _HardwareManager As HardwareManager
    Private _WebServiceHost As Connections.WebServiceHost

    Private WithEvents _SplitManager As ISplitManager
    Private WithEvents _ExternalConnections As ObservableCollection(Of MyriadConnectionBase)

    Private _MixerInterface As MixerInterface
    ''' <summary>
    ''' Assigned from the MyriadLog setter when the log is a MyriadLog, and cleared when the
    ''' database is cleared.
    ''' </summary>
    Private WithEvents _OnAir As OnAirControl

    Private _DirectoryDatabase As GaldeLio.Directory6.DirectoryDatabase

#End Region

#End Region

End Class
