Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.SmartInfo
Imports GaldeLio.MyriadPlayoutCore6.Connections.MyriadNetwork
Imports GaldeLio.MyriadPlayoutCore6.Splits

Namespace GaldeLio.MyriadPlayoutCore6.Connections.SignalR
    ''' <summary>What the playout program's "PlayoutManager" hub calls on its clients.</summary>
    Public Interface IPlayoutManagerCallback

        ''' <summary>An audio engine event, sent to the clients of the station's group.</summary>
        Class QaeCallbackParams
            ''' <summary>
            ''' One QaeCallbackParams shape serves all seven kinds, so a handler branches on
            ''' CallbackType before it reads QaeMode or Reference.
            ''' </summary>
            Enum CallbackTypeEnum
                ModeUpdated
                GoReceived
                LogPlaybackTransferred
                ItemPaused
                ItemResumed
                ItemSecondaryStarted
                ItemSecondaryCompleted
            End Enum

            ''' <summary>
            ''' Leaves CallbackType at ModeUpdated, the enum's first value (0).
            ''' </summary>
            Public Sub New()
            End Sub

            Public Sub New(callbackType As CallbackTypeEnum)
                Me.CallbackType = callbackType
            End Sub

            Public Property CallbackType As CallbackTypeEnum
            Public Property QaeMode As DbCoreShared.QaeModeEnum
            ''' <summary>The log item's reference, or the destination location of a transfer.</summary>
            Public Property Reference As Integer
        End Class

        Sub StationOpened(stationInfo As StationInfo)
        Sub StationClosed(stationId As Integer)
        Sub MediaPlayersConfigurationUpdated(stationId As Integer)
        Sub RemoteUserAuthenticated(userName As String)
        Sub CurrentUserChanged(user As MyriadUser)
        Sub OnAirStatusChanged(newStatus As OnAirControl.StatusEnum)

        ''' <summary>A log item changed: the change and its new value as JSON.</summary>
        Sub LogItemChanged(reference As Integer, changeType As ILog.ItemChangeTypeEnum, valueJson As String)
        ''' <summary>
        ''' These pushes use the same QaeState and QaeItems types that the hub's QaeGetState and
        ''' QaeGetCurrentItems return.
        ''' </summary>
        Sub QaeEventCallback(params As QaeCallbackParams)
        Sub QaeStateUpdate(state As QaeState)
        Sub QaeItemsUpdate(items As QaeItems)
        Sub QaeItemPositionUpdate(reference As Integer, update As QaeBase.QaeItemPositionUpdate)

        Sub SetCurrentAndNextLogItemsByCallback(e As NowPlayingEventArgs)
        Sub SetCurrentShowInformationByCallback(e As ShowInformationEventArgs)
        Sub SendSocialMessageByCallback(e As SocialMediaMessageEventArgs)
        ''' <summary>
        ''' PlayoutManagerClient listens for these two by their names as strings and raises
        ''' SplitGroupActionReceived and SplitBreakActionReceived, so renaming them here means
        ''' changing those strings too.
        ''' </summary>
        Sub SplitGroupActionByCallback(e As SplitGroupActionEventArgs)
        Sub SplitBreakActionByCallback(e As SplitBreakActionEventArgs)
        ''' <summary>
        ''' The split callbacks carry the stationId alongside their event, unlike the Qae and
        ''' SmartInfo callbacks; SplitPlayerSplitBreakNotification shares its argument type with
        ''' SplitManagerSplitBreakNotification.
        ''' </summary>
        Sub SplitManagerStatusUpdate(stationId As Integer, status As SplitStatus)
        Sub SplitManagerSplitGroupsInformationNotification(stationId As Integer, e As SplitGroupInfoEventArgs)
        Sub SplitManagerSplitBreaksInformationNotification(stationId As Integer, e As SplitBreakInfoEventArgs)
        Sub SplitManagerSplitGroupNotification(stationId As Integer, e As SplitGroupNotificationEventArgs)
        Sub SplitManagerSplitBreakNotification(stationId As Integer, e As SplitBreakNotificationEventArgs)
        Sub SplitPlayerSplitBreakNotification(stationId As Integer, e As SplitBreakNotificationEventArgs)

        Sub SmartInfoCurrentItemUpdate(info As SmartInfoItem)
        Sub SmartInfoWeatherUpdate(info As SmartInfo.Weather.WeatherReport)
        Sub SmartInfoTrafficUpdate(report As SmartInfo.Traffic.TrafficReport)
        Sub SmartInfoCustomTabUpdate(e As SmartInfoEngine.CustomTabReportUpdatedEventArgs)
    End Interface
End Namespace
