Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadCore6.Splits
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Stations
Imports GaldeLio.MyriadDatabaseCore6.AdvertBreaks
Imports GaldeLio.MyriadDatabaseCore6.SmartInfo
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.Connections.SignalR
Imports GaldeLio.MyriadPlayoutCore6.Connections.MyriadNetwork
Imports GaldeLio.MyriadPlayoutCore6.Splits

Namespace GaldeLio.MyriadPlayoutCore6.Connections.SignalR
    ''' <summary>
    ''' The methods of the playout program's SignalR hub "PlayoutManager": a client authenticates,
    ''' selects a station and then reads or drives its log, audio engine, on-air control,
    ''' favourites, splits and SmartInfo.
    ''' </summary>
    Public Interface IPlayoutManager
        Inherits IMediaEngineList

        ''' <summary>The playout program's settings a client needs.</summary>
        Class Settings
            ''' <summary>
            ''' Returned by GetSettings; OnAirControlSettings and MediaEnginePlayersType reuse the
            ''' types of PlayoutSettingsCore and MediaEngine rather than copies of them, and Guid
            ''' and MediaEngineInstanceGuid are two separate identifiers.
            ''' </summary>
            Public Property ProfileName As String
            Public Property Guid As Guid
            Public Property ForceQaeMode As Boolean
            Public Property OnAirControlSettings As PlayoutSettingsCore.OnAirControlSettings
            Public Property MultiStationMode As Boolean
            Public Property MediaEnginePlayersType As MediaEngine.PlayerTypeEnum
            Public Property MediaEngineInstanceGuid As Guid
        End Class

        ''' <summary>
        ''' Returned by GetCurrentTime with two separate readings of the server's clock, local and
        ''' UTC, so a client takes either without converting.
        ''' </summary>
        Class CurrentTimeResult
            Public Property CurrentTimeLocal As Date
            Public Property CurrentTimeUtc As Date
        End Class

        ''' <summary>The split groups of the selected station, or why they could not be read.</summary>
        Class ReadSplitGroupInformationResult
            ''' <summary>
            ''' The success form: FailMessage stays Nothing and the caller fills Groups and
            ''' GroupRanges.
            ''' </summary>
            Public Sub New()
            End Sub

            ''' <summary>
            ''' The failure form: only FailMessage is set, so Groups and GroupRanges stay Nothing
            ''' and a client must check FailMessage before reading them.
            ''' </summary>
            Public Sub New(failMessage As String)
                Me.FailMessage = failMessage
            End Sub

            Public Property FailMessage As String
            Public Property Groups As List(Of SplitGroup)
            Public Property GroupRanges As List(Of SplitGroupRange)
        End Class

        ''' <summary>The split break lengths of the selected station, or why they could not be read.</summary>
        Class ReadSplitBreakLengthsResult
            ''' <summary>
            ''' The success form: FailMessage stays Nothing and the caller fills Breaks.
            ''' </summary>
            Public Sub New()
            End Sub

            ''' <summary>
            ''' The failure form: Breaks stays Nothing, so a client checks FailMessage first.
            ''' </summary>
            Public Sub New(failMessage As String)
                Me.FailMessage = failMessage
            End Sub

            Public Property FailMessage As String
            Public Property Breaks As List(Of AdvertBreak)
        End Class

        ''' <summary>
        ''' Hub methods are matched by name: PlayoutManagerClient invokes
        ''' AuthenticateWithApplicationType, StationSelectBySplitExternalReference and the Splits
        ''' methods as strings, so renaming a member here breaks those calls unless the strings
        ''' change too.
        ''' </summary>
        Function Authenticate(username As String, passwordMd5 As String) As Task(Of BooleanResult)
        ''' <summary>
        ''' PlayoutManagerClient calls this first after connecting, passing Environment.UserName and
        ''' an empty password, and goes no further unless BooleanResult.Result is True.
        ''' </summary>
        Function AuthenticateWithApplicationType(username As String, passwordMd5 As String, appType As ClientApplicationTypeEnum) As Task(Of BooleanResult)
        Function GetCurrentTime() As Task(Of CurrentTimeResult)
        Function GetCurrentUser() As ObjectResult(Of MyriadUser)
        Function GetSettings() As ObjectResult(Of Settings)

        Function StationSelect(stationId As Integer) As BooleanResult
        ''' <summary>
        ''' PlayoutManagerClient calls this after authenticating and before registering with the
        ''' split manager; the station is found by its split external reference rather than by an
        ''' id.
        ''' </summary>
        Function StationSelectBySplitExternalReference(externalReference As String) As BooleanResult
        Function StationGetOpenStations() As Task(Of ObjectResult(Of List(Of StationInfo)))
        Function StationGetSelectedInformation() As ObjectResult(Of StationInfo)
        Function StationGetSelectedSettings() As ObjectResult(Of StationSettings)
        Function StationGetSelectedEnablerCodeInfo() As Task(Of ObjectResult(Of StationEnablerCodeInfo))
        Function ChangeStation(stationId As Integer) As Task(Of BooleanResult)
        Function DatabaseGetDescription() As ObjectResult(Of DatabaseDescription)
        Function DatabaseGetSettings() As ObjectResult(Of DatabaseSettings)

        Function QaeGetState() As Task(Of ObjectResult(Of QaeState))
        Function QaeGo() As Task(Of BooleanResult)
        Function QaeChangeMode(mode As DbCoreShared.QaeModeEnum) As Task(Of BooleanResult)
        Function QaeChangeModeParams(params As IQae.ChangeModeParams) As Task(Of BooleanResult)
        Function QaeRequestCueItem(itemIndex As Integer) As Task(Of BooleanResult)
        Function QaeRequestPlayItem(itemIndex As Integer, reason As QnxtAudioEngine.QaeGoReasonEnum) As Task(Of BooleanResult)
        Function QaeDumpItem(itemIndex As Integer, dumpType As QaeBase.DumpTypeEnum) As Task(Of BooleanResult)
        Function QaeToggleItemChainType(itemIndex As Integer) As Task(Of BooleanResult)
        Function QaeStartSmartTransfer(destinationLocationId As Integer) As Task(Of BooleanResult)
        Function QaeCompleteSmartTransfer() As Task(Of BooleanResult)
        Function QaeCancelSmartTransfer() As Task(Of BooleanResult)
        Function QaeGetCurrentItems() As ObjectResult(Of QaeItems)
        ''' <summary>
        ''' Methods returning Task are awaited by the hub before the client gets its answer, while
        ''' the plain ones such as this and the SmartInfo getters answer directly; a SignalR client
        ''' invokes both kinds the same way.
        ''' </summary>
        Function QaeStartEvents() As BooleanResult
        Function QaeStopEvents() As BooleanResult

        ''' <summary>
        ''' Reads a range bounded by two LogItemSequence values, whereas LogReadDisplayItemsForHours
        ''' below takes plain integer sequence bases and can be asked to populate missing sequences.
        ''' </summary>
        Function LogReadDisplayItems(startSequence As LogItemSequence, endSequence As LogItemSequence) As Task(Of ObjectResult(Of ILog.ReadDisplayItemsResult))
        Function LogReadDisplayItemsForHours(startSequenceBase As Integer, endSequenceBase As Integer, populateMissingSequences As Boolean) As Task(Of ObjectResult(Of LogItems))
        Function LogSetItemChainType(itemSequence As LogItemSequence, newChainType As LogItemChainTypeEnum) As Task(Of BooleanResult)
        Function LogDeleteLogItem(reference As Integer, softDelete As Boolean, deleteVoiceLink As Boolean) As Task(Of BooleanResult)
        Function LogRestoreLogItem(reference As Integer) As Task(Of BooleanResult)
        ''' <summary>
        ''' The image comes back as a Byte array inside the result, which the JSON protocol carries
        ''' as a base64 string.
        ''' </summary>
        Function MediaReadImage(mediaId As Integer, imageType As MediaImage.ImageTypeEnum) As ObjectResult(Of Byte())

        Function OnAirControlRequest() As Task(Of BooleanResult)
        Function OnAirControlRelease() As Task(Of BooleanResult)
        Function OnAirControlGetStatus() As Task(Of ObjectResult(Of OnAirControl.StatusEnum))

        Function FavouritesGetCurrentSet() As Task(Of ObjectResult(Of FavouritesSet))
        Function FavouritesGetSetsList(setsType As DbCoreShared.FavouritesTypeEnum) As Task(Of ObjectResult(Of FavouritesSetList))
        Function FavouritesReadSet(setsType As DbCoreShared.FavouritesTypeEnum, title As String) As Task(Of ObjectResult(Of FavouritesSet))
        ''' <summary>
        ''' In FavouritesSet, favourite indexes count from 1 to FavouritesSet.NumberFavourites (20),
        ''' and a mediaId of 0 or less stands for an empty slot.
        ''' </summary>
        Function FavouritesSetItem(setType As DbCoreShared.FavouritesTypeEnum, title As String, favouriteIndex As Integer, mediaId As Integer) As Task(Of BooleanResult)
        ''' <summary>
        ''' Playing or cueing a favourite or a quick-play item returns an IntegerResult, unlike the
        ''' set and split-group calls, which return a BooleanResult.
        ''' </summary>
        Function FavouritesPlayItem(favouriteIndex As Integer, mediaId As Integer, playMode As FavouritesPreferences.PlayModeEnum) As Task(Of IntegerResult)
        Function FavouritesCueItem(favouriteIndex As Integer, mediaId As Integer, playMode As FavouritesPreferences.PlayModeEnum) As Task(Of IntegerResult)
        Function FavouritesPlaySplitGroup(groupId As Integer, playMode As FavouritesPreferences.PlayModeEnum) As Task(Of BooleanResult)
        Function FavouritesCueSplitGroup(groupId As Integer, playMode As FavouritesPreferences.PlayModeEnum) As Task(Of BooleanResult)
        Function QuickPlayMediaItem(mediaId As Integer, params As QuickPlayParams) As Task(Of IntegerResult)
        Function QuickCueMediaItem(mediaId As Integer, params As QuickPlayParams) As Task(Of IntegerResult)

        ''' <summary>
        ''' PlayoutManagerClient registers as controller, or as slave below, with a newly
        ''' constructed, empty SplitsRegisterInformation, and only after its station select has
        ''' succeeded.
        ''' </summary>
        Function SplitsRegisterAsController(info As ISplitManager.SplitsRegisterInformation) As Task(Of BooleanResult)
        Function SplitsUnRegisterAsController() As Task(Of BooleanResult)
        Function SplitsRegisterAsSlave(info As ISplitManager.SplitsRegisterInformation) As Task(Of BooleanResult)
        Function SplitsUnRegisterAsSlave() As Task(Of BooleanResult)
        Function SplitsGetSplitStatus() As Task(Of ObjectResult(Of SplitStatus))
        ''' <summary>
        ''' PlayoutManagerClient sends its split status and split actions through this and the two
        ''' Perform methods, and gets False back while it is disconnected or when the call throws.
        ''' </summary>
        Function SplitsSetSplitStatus(e As SplitStatus) As Task(Of BooleanResult)
        Function SplitsSplitGroupNotification(e As SplitGroupNotificationEventArgs) As Task(Of BooleanResult)
        Function SplitsSplitBreakNotification(e As SplitBreakNotificationEventArgs) As Task(Of BooleanResult)
        Function SplitsPerformSplitGroupAction(e As SplitGroupActionEventArgs) As Task(Of BooleanResult)
        Function SplitsPerformSplitBreakAction(e As SplitBreakActionEventArgs) As Task(Of BooleanResult)
        Function ReadSplitGroupInformation() As Task(Of ReadSplitGroupInformationResult)
        ''' <summary>
        ''' Takes the dates of the breaks to look up; the answer comes back as AdvertBreak items in
        ''' ReadSplitBreakLengthsResult.Breaks.
        ''' </summary>
        Function ReadSplitBreakLengths(breakDates As List(Of Date)) As Task(Of ReadSplitBreakLengthsResult)
        Function ReadCurrentSplitPlayerBreaks() As Task(Of ObjectResult(Of List(Of AdvertBreak)))
        Function SplitPlayerStartEvents() As Task(Of BooleanResult)
        Function SplitPlayerStopEvents() As Task(Of BooleanResult)

        ''' <summary>
        ''' Each of these three has a callback in IPlayoutManagerCallback named with ByCallback
        ''' added, whose argument type (NowPlayingEventArgs, ShowInformationEventArgs,
        ''' SocialMediaMessageEventArgs) wraps what is passed here; ShowInformationEventArgs adds
        ''' the StationId.
        ''' </summary>
        Function SetCurrentAndNextLogItems(currentItems As List(Of LogItem), awaitCompletion As Boolean) As Task(Of BooleanResult)
        Function SetCurrentShowInformation(info As MyriadCore6.NowPlaying.ShowInformation) As Task(Of BooleanResult)
        Function SendSocialMessage(reference As String, message As String, source As SendSocialMessageSourceEnum) As Task(Of BooleanResult)

        ''' <summary>
        ''' The SmartInfo getters return the current value at once; SmartInfoCurrentItemUpdate and
        ''' the other SmartInfo callbacks carry the same types.
        ''' </summary>
        Function SmartInfoGetCurrentItem() As ObjectResult(Of SmartInfoItem)
        Function SmartInfoGetCurrentWeather() As ObjectResult(Of SmartInfo.Weather.WeatherReport)
        Function SmartInfoGetCurrentTraffic() As ObjectResult(Of SmartInfo.Traffic.TrafficReport)
        ''' <summary>
        ''' tabNumber picks the custom tab, whereas the matching update callback carries a
        ''' CustomTabReportUpdatedEventArgs instead.
        ''' </summary>
        Function SmartInfoGetCurrentCustomReport(tabNumber As Integer) As ObjectResult(Of SmartInfo.Custom.CustomTabReport)
    End Interface
End Namespace
