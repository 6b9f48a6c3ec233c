' Handles three jobs for the application: restarting model stations in automatic mode, shutting
' the engine down in order, and a shorter overload for prompting to open a station.
' DoAutoRestartAsync picks a restart point from the item on the playing player, or else from the
' station log around the current hour. It then switches the station's Qae to Auto mode and presses
' Go only for the log-based case, before sending a notification and recording a directory event.
' ShutdownEngineAsync releases licensing, timers, web listeners, settings, the user session,
' stations, windows, the pad player, the media engine, the databases, hardware and UI resources in
' a fixed sequence.
Imports System.Windows.Threading
Imports GaldeLio.Common6
Imports GaldeLio.Directory6
Imports GaldeLio.Common6.DispatchService
Imports GaldeLio.Localisation
Imports GaldeLio.MyriadPlayout6.My.Resources
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.DbCoreShared
Imports GaldeLio.MyriadDatabaseCore6.IQae
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.SmoothStream6
Imports Newtonsoft.Json
Imports NetSparkle
Imports NetSparkle.Enums
Imports NetSparkle.Interfaces
Imports NetSparkle.Samples.NetCore
Imports System.Windows
Imports GaldeLio.MyriadDatabaseCore6.AzureMethods
Imports GaldeLio.MyriadDatabaseCore6.Notifications
Imports GaldeLio.MyriadPlayout6.UI

Partial Public Class Application
    Inherits System.Windows.Application


    Private Async Function DoAutoRestartAsync(station As ActiveStationInfo, requestOnAirControl As Boolean) As Task(Of Boolean)
        'input - modded for only running on models so only passed models data
        If station Is Nothing Then Return False
        ' Only model stations are restarted; any other station type returns False with nothing
        ' changed.
        If station.StationInfo.StationType <> StationInfo.StationTypeEnum.Model Then
            Return False
        End If
        'find out which player is playing
        Dim LastPlayer As MediaPlayerBase = _MediaEngine.MediaPlayers.Players.Values.OrderByDescending(Function(p) p.State.RemainingTimeToExtro).Where(Function(p) p.State.Status = MediaPlayerState.StateEnum.Play And p.LogReference <> 0).Select(Function(p) p).FirstOrDefault()
        ' ItemBased becomes True only when the restart comes from a playing item, and it later
        ' decides whether Go is pressed.
        Dim ItemBased As Boolean = False
        ' The default restart point is the current hour's sequence base with item 0, kept if
        ' nothing better is found.
        Dim RestartSequence As New LogItemSequence(LogItemSequence.GetSequenceBaseFromUtcDateTime(DateTime.UtcNow), 0)
        Dim TempStation = station 'need this as it gets cleared on send all
        ' LastPlayer is the playing player with a nonzero log reference and the largest remaining
        ' time to extro, or Nothing if no player qualifies.
        If LastPlayer IsNot Nothing Then
            'get last played item                
            Dim LastPlayerSeq = TempStation.MyriadLog.ReadItemSequence(LastPlayer.LogReference)
            ' A SequenceBase of 0 means the reference did not resolve to a log item, so the
            ' hour-based fallback is used instead.
            If LastPlayerSeq.SequenceBase > 0 Then
                RestartSequence = LastPlayerSeq
                ItemBased = True
            End If
        End If

        If ItemBased = False Then 'just get start of current hour
            Dim tmpSeq As LogItemSequence = TempStation.MyriadLog.ReadFirstItemSequenceAfterTime(DateTime.UtcNow)
            ' A Reference above 0 means the log has an item after the current time.
            If tmpSeq.Reference > 0 Then 'actually have an item in the next hour
                ' When the next item belongs to a later hour, it is used only if the current hour
                ' has a start item. Otherwise the restart stays at the current hour's base, item
                ' 0.
                If tmpSeq.SequenceBase > RestartSequence.SequenceBase Then 'item starts at least next hour
                    'check if is a start item
                    Dim StartItm = TempStation.MyriadLog.ReadHourStartItem(RestartSequence.SequenceBase, CmdLineSilent)
                    If StartItm IsNot Nothing Then 'can use start item
                        RestartSequence = tmpSeq
                    End If
                Else
                    ' The next item lies within the current hour, so the restart begins at that
                    ' item.
                    RestartSequence = tmpSeq
                End If
            Else
                'shouldn't hit this code as we aren't starting at last item played first clean up line if ok to avoid the next hour item being at item play time
                Dim StartItm = TempStation.MyriadLog.ReadHourStartItem(RestartSequence.SequenceBase, CmdLineSilent)
                ' With no later item but with a start item for this hour, the restart moves to the
                ' next hour's base, item 0.
                If StartItm IsNot Nothing Then
                    RestartSequence = New LogItemSequence(LogItemSequence.GetSequenceBaseFromUtcDateTime(DateTime.UtcNow.AddHours(1)), 0)
                End If
            End If
        End If
        'construct change mode request and fire it off!
        Dim CmParams As New ChangeModeParams
        CmParams.StartSequence = RestartSequence
        CmParams.NewMode = DbCoreShared.QaeModeEnum.Auto
        CmParams.Reason = ChangeModeReasonEnum.AutoPresenter
        CmParams.PromptStartAfterCurrent = False
        ' Whether on-air control is forced comes straight from the caller.
        CmParams.ForceTakeOnAirControl = requestOnAirControl ' true or false
        CmParams.SilentMode = CmdLineSilent
        'Step 1 - ChangeModeStationToAuto
        Dim Changeres As Boolean = Await TempStation.Qae.ChangeModeAsync(CmParams)
        ' If the mode change fails, a failure event is recorded and the method returns before Go
        ' or any notification happens.
        If Not Changeres Then
            Await DirectoryDatabase.AddEventAsync(New EventItem(2004, 2, GeneralResources.FailedToStartText, DirectoryEventStatusEnum.Failure))
            Return False
        End If

        'Step 2 - GoRestartStationAutoInternal(use go method)
        If Not ItemBased Then
            ' Go is pressed only for hour-based restarts; an item-based restart relies on the mode
            ' change alone.
            Dim GoRes = Await TempStation.Qae.GoPressedAsync(QnxtAudioEngine.QaeGoReasonEnum.AutoDefault)
            If _MediaEngine.PlayersType = MediaEngine.PlayerTypeEnum.MediaList Then
                ' For media-list engines, a fallback list still running on the remote client is
                ' stopped and cleared.
                If _MediaEngine.RemoteMediaEngineClient IsNot Nothing AndAlso _MediaEngine.RemoteMediaEngineClient.FallbackMediaListIsRunning Then
                    _MediaEngine.RemoteMediaEngineClient.StopAndClearFallbackList()
                End If
            End If
        End If

        Dim autoRestartPubNotificationParams As NotificationParams = Manager.GetNotificationParams(NotificationTypeEnum.StationAutoRestartPublic, TempStation.StationInfo.StationName)
        ' This send is not awaited, and it is skipped silently if the database or its notification
        ' manager is Nothing.
        _MyriadDatabase?.NotificationManager?.SendNotificationAsync(NotificationTypeEnum.StationAutoRestartPublic, CStr(TempStation.StationInfo.FamilySettingsStationId), autoRestartPubNotificationParams)
        Await DirectoryDatabase.AddEventAsync(New EventItem(2004, 2, "", DirectoryEventStatusEnum.Success))
        TempStation = Nothing
        Return True
    End Function

    Friend Async Function ShutdownEngineAsync() As Task

        'Do any necessary clean up

        Debug.EnterMethod()

        ' Licensing is shut down and given a 100 ms pause before the manager reference is dropped.
        If _LicenseManager IsNot Nothing Then
            Await _LicenseManager.ShutdownLicensingAsync()

            Await Task.Delay(100)
            _LicenseManager = Nothing
        End If
        SmartInfoEngines?.Engines?.Clear()

        If _AppTimer IsNot Nothing Then _AppTimer.Stop()

        If SharedWebServiceHost IsNot Nothing Then
            SharedWebServiceHost.ShutdownListeners()
            SharedWebServiceHost = Nothing
        End If

        ' A failure to save settings is swallowed so the rest of shutdown still runs.
        Try
            My.Settings.Save()
        Catch ex As Exception

        End Try

        'Log user out

        Try
            ' Logout errors are also swallowed, and logout is attempted only when a user is signed
            ' in.
            If DirectoryDatabase IsNot Nothing AndAlso DirectoryDatabase.CurrentUser IsNot Nothing Then
                Await LogoutAsync(LogoutReasonEnum.Shutdown, False)
            End If
        Catch ex As Exception

        End Try
        ' The stations are copied to a list so the loop does not walk the live collection while
        ' stations are being closed.
        Dim ActiveStationList As List(Of ActiveStationInfo) = ActiveStations.Values.ToList()
        'Close stations
        For Each ActiveStation As ActiveStationInfo In ActiveStationList
            If ActiveStation IsNot Nothing Then
                Await CloseStationAsync(ActiveStation, CloseStationReasonEnum.Shutdown, True)
            End If
        Next

        ' The loop runs from the end so the indexes stay valid if closing a window removes it from
        ' AllMainWindows.
        For I As Integer = AllMainWindows.Count - 1 To 0 Step -1
            DirectCast(AllMainWindows(I), Window).Close()
        Next

        If PadMediaListPlayer IsNot Nothing Then
            With PadMediaListPlayer
                If .IsListRunning Then
                    Await .StopListAsync(MediaListPlayer.CloseItemLevelEnum.All, MediaPlayerState.PlayerEventArgs.ActionSourceEnum.Unknown)
                End If
            End With
            PadMediaListPlayer = Nothing
        End If


        ' Hardware is detached from the media engine before the engine is terminated.
        If HardwareManager IsNot Nothing Then HardwareManager.MediaEngine = Nothing

        'Shutdown MediaEngine
        Await TerminateMediaEngineAsync(MediaEngine)

        MediaEngine = Nothing

        'Update database log
        If DirectoryDatabase IsNot Nothing Then
            ' The second argument is the text form of whether Azure storage is not connected.
            Await DirectoryDatabase.LogApplicationClosedAsync(My.Application.Info, CStr(Not AzureStorage.IsConnected))

            ' ShutdownDatabase runs on its own thread, and Join blocks until it finishes before
            ' the remaining teardown continues.
            Dim Th = New System.Threading.Thread(AddressOf ShutdownDatabase)
            Th.Start()
            Th.Join()

        End If

        PlayoutSettings = Nothing

        CommandProcessor = Nothing
        If HardwareManager IsNot Nothing Then
            HardwareManager.RemoveAllConnections()
            HardwareManager = Nothing
        End If

        EventNotifier?.Shutdown()

        If MyriadDatabase IsNot Nothing Then
            MyriadDatabase.CloseDatabase()
            MyriadDatabase = Nothing
        End If

        AllMainWindows.Clear()

        MainPlayoutWindow = Nothing

        ' UI resources are released through the dispatch service, after every window has been
        ' closed and the references cleared.
        DispatchService.Invoke(AddressOf ReleaseUiResources)
        SmoothStreamMethods.TerminateSmxLibrary()
        Debug.ExitMethod()
    End Function

    Friend Async Function PromptOpenStationAsync(reason As LoginReasonEnum, silentMode As Boolean) As Task(Of Boolean)
        ' Forwards to the three-argument overload with -1 as the middle argument.
        Return Await PromptOpenStationAsync(reason, -1, silentMode)
    End Function

End Class
