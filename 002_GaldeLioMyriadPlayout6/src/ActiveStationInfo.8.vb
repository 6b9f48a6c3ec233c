' Handles a station's hardware status lines, the shutdown of its connections, reactions to media
' engine and log events, and the periodic work done on each app timer tick.
' SetQaeHardwareLineStatesAsync and CloseConnectionsAsync share HardwareManager: once the close
' clears it, line updates do nothing. AppPeriodicTimerTickAsync renews the station's enabler code
' when needed, then may start the schedule-ahead check, gated by the station's scheduling settings
' and _ScheduleAheadNextCheckUtc.
Imports GaldeLio.MyriadCore6.Utilities
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.AzureMethods
Imports GaldeLio.MyriadDatabaseCore6.Browse
Imports GaldeLio.MyriadDatabaseCore6.Library.Connection
Imports GaldeLio.MyriadDatabaseCore6.Library.Logs
Imports GaldeLio.MyriadDatabaseCore6.Schedule
Imports GaldeLio.MyriadDatabaseCore6.StationSettings
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6.Stations
Imports GaldeLio.MyriadDatabaseCore6.Streaming
Imports GaldeLio.MyriadDatabaseCore6.Users
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.ControlSurfaces
Imports GaldeLio.MyriadPlayoutCore6.Devices
Imports GaldeLio.MyriadPlayoutCore6.Hardware
Imports GaldeLio.MyriadPlayoutCore6.Presets
Imports GaldeLio.MyriadPlayoutCore6.Script
Imports MyriadPlayout
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6.Enums
Imports GaldeLio.MyriadPlayout6.UI.ViewModels
Imports GaldeLio.MyriadDatabaseCore6.Interaction
Imports GaldeLio.MyriadCore6.Abstraction
Imports GaldeLio.MyriadDatabaseCore6.Library

Partial Public Class ActiveStationInfo
    Implements ComponentModel.INotifyPropertyChanged

#Region "Methods"

    ''' <summary>
    ''' Sets multiple line states simultaneously.
    ''' </summary>
    ''' <param name="lines">Third party device settable lines.</param>
    ''' <param name="otherLines">Hardware manager lines.</param>
    ''' <param name="display">Specifies the queried hardware QAE display.</param>
    ''' <param name="newState">Indicates the new line state.</param>
    Private Async Function SetQaeHardwareLineStatesAsync(lines As Generic.List(Of HardwareManagerBase.LineAssignment), otherLines As Generic.List(Of OtherDeviceBase.StatusDisplayLine), display As QaeStatus.DisplayEnum, newState As HardCoreClient6.HardwareLineStateEnum) As Task
        ' Both line lists are matched against this station's id, so with no StationInfo there is
        ' nothing to match and the call does nothing.
        If Me.StationInfo IsNot Nothing Then

            ' HardwareManager is set to Nothing by CloseConnectionsAsync, so after shutdown no
            ' line is driven.
            If HardwareManager IsNot Nothing Then
                Try
                    'Determine type of station to run this command on.
                    If lines IsNot Nothing Then
                        'Third party device settable line(s).
                        For Each line In lines
                            Dim qae = TryCast(line.Assignment, QaeStatus)
                            ' A QaeStatus with StationId -1 matches every station; otherwise the
                            ' line must belong to this station and to the requested display.
                            If qae IsNot Nothing AndAlso (qae.StationId = -1 Or qae.StationId = StationInfo.StationId) AndAlso qae.Display = display Then
                                ' Lines already in the requested state are skipped, so repeated
                                ' calls with the same state send no hardware writes.
                                If line.State = newState Then Continue For
                                'OK to update the associated line here.
                                Try
                                    ' Each write has a one-second timeout. If it fails, the loop
                                    ' moves to the next line and the stored state is left
                                    ' unchanged.
                                    Await HardwareManager.SetHardwareLineAsync(line.Address, newState, TimeSpan.FromSeconds(1))
                                Catch ex As Exception
                                    Continue For
                                End Try
                                'Update the state in non-volatile memory.
                                If newState <> HardCoreClient6.HardwareLineStateEnum.PulseOnOff Then
                                    ' The stored state is updated only after a successful write. A
                                    ' PulseOnOff request is still sent to the hardware, but the
                                    ' stored state keeps its previous value.
                                    line.State = newState
                                End If
                            End If
                        Next
                    End If
                    If otherLines IsNot Nothing Then
                        For Each otherLine In otherLines
                            Dim qae = TryCast(otherLine.Assignment, QaeStatus)
                            If qae IsNot Nothing AndAlso (qae.StationId = -1 Or qae.StationId = StationInfo.StationId) AndAlso qae.Display = display Then
                                ' For these lines the current state is read back from the device
                                ' line through its display reference rather than from a stored
                                ' field.
                                If otherLine.DeviceLine.GetState(otherLine.DisplayReference) = newState Then Continue For
                                Try
                                    ' A failure on one device line is swallowed, so the remaining
                                    ' lines are still updated.
                                    otherLine.SetState(newState, TimeSpan.FromSeconds(1))
                                Catch ex As Exception

                                End Try
                            End If
                        Next
                    End If
                Catch ex As Exception

                End Try
            End If
        End If
    End Function

    ''' <summary>
    ''' Releases the station's hardware, external, web service and split connections so the station
    ''' can be shut down.
    ''' </summary>
    Public Async Function CloseConnectionsAsync() As Task
        Me.HardwareManager = Nothing

        If Me._ExternalConnections IsNot Nothing Then
            Dim tasks As New Generic.List(Of Task)
            For Each o In Me._ExternalConnections
                If o IsNot Nothing Then
                    tasks.Add(o.ShutdownAsync)
                End If
            Next
            ' All external connections shut down concurrently. If any shutdown throws, WhenAll
            ' rethrows it and the list is not cleared.
            Await Task.WhenAll(tasks)
            Me._ExternalConnections?.Clear()
        End If

        If WebServiceHost IsNot Nothing Then
            WebServiceHost = Nothing
        End If
        Me.SplitManager = Nothing

    End Function

    Private Async Sub _MediaEngine_EngineConnectedEvent(mediaEngine As MediaEngine, engineType As MediaEngine.PlayerTypeEnum) Handles _MediaEngine.EngineConnectedEvent
        'Tell the other instances the media engine address for this station so they can check which station is playing an item.
        My.Application.SharedWebServiceHost.UpdateMediaEngineHostCache(StationInfo.StationId, mediaEngine)
        ' Runs after the host cache update, so the other instances know this engine before its key
        ' is sent.
        Await SendBRAPIKeyToMediaEngineAsync()
    End Sub

    Private Async Sub MyriadLog_HoursChangedEvent(sender As ILog, e As ILog.LogHoursChangedEventArgs) Handles _MyriadLog.HoursChangedEvent
        ___BRDebug.EnterMethod2(DebugMode.Verbose, $"e:{e?.ToString}")
        ' Only gap distribution, auto-fill and rule scheduling change the caption; other change
        ' types are ignored.
        Select Case e.ChangeType
            Case ILog.HoursChangeTypeEnum.DistributeGap, ILog.HoursChangeTypeEnum.AutoFill, ILog.HoursChangeTypeEnum.RuleScheduled
                UpdateScheduledUntilCaption()
        End Select
        Await Task.CompletedTask
        ___BRDebug.ExitMethod2(DebugMode.Verbose, "")
    End Sub
#End Region

    ''' <summary>
    ''' Enabler renewal applies only to top-level stations (no ParentStationId) whose database is
    ''' the concrete MyriadDatabase, since the read methods are called on that type.
    ''' </summary>
    Public Async Function AppPeriodicTimerTickAsync() As Task
        '5sec

        'Check if there is a new enabler code available.
        If Me.StationInfo.ParentStationId Is Nothing AndAlso
           TypeOf Me.MyriadDatabase Is MyriadDatabase Then
            Dim db = CType(Me.MyriadDatabase, MyriadDatabase)


            ' Renewal is considered only while Azure storage is not connected. With no code found,
            ' the failure time is cleared.
            Dim oCheck = Await db.ReadStationEnablerCodeAsync(Me.StationInfo.StationId, False, False, True)
            If AzureMethods.AzureStorage.IsConnected = False Then
                If oCheck Is Nothing Then
                    Me._LastEnablerCodeRenewalFailedUtc = Nothing
                ElseIf (oCheck.LastAuthenticatedUtc Is Nothing OrElse oCheck.LastAuthenticatedUtc.Value <= DateTime.UtcNow.AddDays(-1)) AndAlso
                    (Me._LastEnablerCodeRenewalFailedUtc Is Nothing OrElse DateTime.UtcNow > Me._LastEnablerCodeRenewalFailedUtc.Value.AddHours(12)) Then
                    'Request new enabler code.
                    oCheck = Await db.ReadStationEnablerCodeAsync(Me.StationInfo.StationId, True, True, False)
                    ' A failed renewal records its time, and the next attempt waits 12 hours.
                    ' Example: a failure at 08:00 UTC blocks retries until just after 20:00 UTC,
                    ' even if the code is older than a day.
                    If oCheck Is Nothing Then
                        Me._LastEnablerCodeRenewalFailedUtc = DateTime.UtcNow
                    Else
                        Me._LastEnablerCodeRenewalFailedUtc = Nothing
                    End If
                End If
            End If
            db = Nothing
        End If

        'Check if the scheduleahead engine is enabled for this station:-
        If Me.MyriadLog?.StationSettings?.Scheduling Is Nothing OrElse Me.Qae Is Nothing Then Exit Function
        ' Continuous and Disabled modes never trigger this check. Other modes need the current
        ' minute to be in the 10–52 window and at or past the configured minute. Example: with the
        ' setting at 15, minutes 10–14 are skipped. A setting of 55 never passes, because the
        ' window ends at 52.
        If Me.MyriadLog.StationSettings.Scheduling.AutoScheduleHoursAhead <> AutoScheduleHoursAheadEnum.Continuous AndAlso
                Me.MyriadLog.StationSettings.Scheduling.AutoScheduleHoursAhead <> AutoScheduleHoursAheadEnum.Disabled AndAlso
                ModGeneral.IsInRange(DateTime.Now.Minute, 10, 52) AndAlso
                DateTime.Now.Minute >= Me.MyriadLog.StationSettings.Scheduling.AutoScheduleHoursAheadMinsPastHour Then
            'Check we are doing checks on this station for the local time of this PC:-
            If _ScheduleAheadNextCheckUtc = DateTime.MinValue OrElse DateTime.UtcNow >= _ScheduleAheadNextCheckUtc Then
                'OK, we can check now.
                Call CheckScheduleAheadAsync() 'Start the processes now. Nothing will happen if they are already in progress.
            End If
        End If


    End Function

End Class
