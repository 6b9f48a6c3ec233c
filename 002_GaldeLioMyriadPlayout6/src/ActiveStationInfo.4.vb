Imports System.ComponentModel
Imports System.Threading
Imports GaldeLio.Common6
Imports GaldeLio.Common6.CountDownHelper
Imports GaldeLio.Common6.UI.Converters
Imports GaldeLio.Common6.UI.ViewModels
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6

Partial Public Class ActiveStationInfo
    Implements INotifyPropertyChanged

#Region "Schedule Ahead"

    ' A reason to avoid running somehow - shouldn't happen if startup processing is done properly
    Private Async Sub CheckScheduleAheadAsync()
        DebugLog2.Enter()

        If Qae Is Nothing Then
            DebugLog2.Exit("No Qae, exiting")
            Exit Sub
        End If

        If OnAir Is Nothing OrElse Not OnAir.IsController Then
            DebugLog2.Exit("Not on-air controller")
            Exit Sub
        End If

        ' TryCast gives Nothing for any other log type, and the null-conditional check below then
        ' exits.
        Dim stationLog = TryCast(MyriadLog, MyriadLog)

        If stationLog?.StationSettings?.Scheduling Is Nothing Then
            DebugLog2.Exit("No settings, exiting")
            Exit Sub
        End If

        Dim startDateTime = DateTime.Now.Date.AddHours(DateTime.Now.Hour).ToUniversalTime 'start at the top of this hour
        If Qae.QaeState.IsRunning Then
            Dim currentHour = Qae.QaeState.CurrentHourDateTimeUtc
            If currentHour > startDateTime Then
                startDateTime = currentHour
            End If
        End If

        Dim endDateTime As Date
        Select Case stationLog.StationSettings.Scheduling.AutoScheduleHoursAhead
            Case AutoScheduleHoursAheadEnum.Disabled
                'shouldn't happen since the variable isn't running
                DebugLog2.Exit("Schedule Ahead is set to disabled, no work to do")
                Exit Sub
            Case AutoScheduleHoursAheadEnum.JustInTime
                DebugLog2.Exit("Schedule Ahead is set to Just In Time, no work to do")
                Exit Sub

            Case AutoScheduleHoursAheadEnum.OneHour
                endDateTime = startDateTime.AddHours(1)
            Case AutoScheduleHoursAheadEnum.TwoHours
                endDateTime = startDateTime.AddHours(2)
            Case AutoScheduleHoursAheadEnum.OneDay
                ' For a start of 14:00 local on day D, the end is 23:00 local on day D+1.
                endDateTime = startDateTime.ToLocalTime.Date.AddDays(1).AddHours(23).ToUniversalTime 'The top of midnight tomorrow is just half an hour away.  Change it out to 11pm tomorrow
            Case AutoScheduleHoursAheadEnum.OneWeek
                endDateTime = startDateTime.ToLocalTime.Date.AddDays(7).AddHours(23).ToUniversalTime 'The top of midnight 1 week from now is just half an hour away.  Change it out to 11pm 1 week from now
            Case AutoScheduleHoursAheadEnum.Custom
                ' Custom adds whole days to the start hour, so the end is not moved to 23:00.
                endDateTime = startDateTime.AddDays(stationLog.StationSettings.Scheduling.AutoScheduleCustomDays)
            Case Else
                ' Any other value is used directly as a number of hours.
                endDateTime = startDateTime.AddHours(CType(stationLog.StationSettings.Scheduling.AutoScheduleHoursAhead, Integer))
        End Select

        'Check the valid period - if the log is already ready then just try again at the start of next hour
        If Qae.QaeState.IsRunning AndAlso endDateTime <= Qae.QaeState.CurrentHourDateTimeUtc Then
            UpdateScheduleAheadNextCheckDue()
            DebugLog2.Exit("log is already passed the end date")
            Exit Sub
        End If

        Try
            ' A zero timeout makes WaitAsync return False at once when another check holds the
            ' semaphore. An overlapping call then returns instead of queueing behind it.
            If Not Await CheckScheduleAheadActive.WaitAsync(TimeSpan.Zero) Then
                'Already running
                DebugLog2.Exit("CheckScheduleAhead already Running, exiting,")
                Exit Sub
            End If
        Catch ex As Exception
            'Pass
        End Try

        Try

            ' Any earlier token source is cancelled before a new one replaces it, so holders of
            ' the old token see cancellation.
            If AutoScheduleAheadCTS IsNot Nothing Then
                AutoScheduleAheadCTS.Cancel()
                AutoScheduleAheadCTS = Nothing
            End If
            AutoScheduleAheadCTS = New CancellationTokenSource
            Dim ct = AutoScheduleAheadCTS.Token

            Dim allHoursStartItems = Await stationLog.ReadHourStartItemsAsync(startDateTime, endDateTime, ct, True)
            If allHoursStartItems Is Nothing Then
                DebugLog2.Append("Failed to read any hour start info from the database")
                Exit Sub
            End If


            If ct.IsCancellationRequested Then
                DebugLog2.Append("Cancelled after reading existing hours")
                Exit Sub
            End If

            'Walk from the start until we find any hours that aren't available
            Dim firstMissingHour As DateTime? = Nothing
            Dim lastMissingHour As DateTime? = Nothing
            Dim anyMissingHours = False
            Dim thisHour = startDateTime
            ' The end hour is inclusive. For OneHour starting at 14:00, both 14:00 and 15:00 are
            ' checked.
            While thisHour <= endDateTime
                ' Matching uses exact equality, so an item counts only if its HourStartUtc falls
                ' exactly on the hour being checked.
                Dim hourStartItem = allHoursStartItems.FirstOrDefault(Function(p) p.HourStartUtc = thisHour)
                If hourStartItem Is Nothing Then
                    If Not firstMissingHour.HasValue Then
                        firstMissingHour = thisHour
                    End If

                    'Not available because it is missing from the log
                    anyMissingHours = True

                ElseIf stationLog.StationSettings.IsAdvertScheduleOrImportEnabled AndAlso Not hourStartItem.AdvertsMerged Then
                    'If adverts are enabled, then check that the adverts have been merged
                    If Not firstMissingHour.HasValue Then
                        firstMissingHour = thisHour
                    End If

                End If
                'Move on to the next hour 
                thisHour += TimeSpan.FromHours(1)
            End While


            If Not firstMissingHour.HasValue Then
                UpdateScheduleAheadNextCheckDue()
                DebugLog2.Append("All hours available, all finished")
                Exit Sub
            End If

            'Now see how long we have until the end of the contiguous section where all hours are available, so that we can schedule the following hours.  This stops oscillation
            'where the time moved on while we are scheduling or we are rescheduling existing hours
            'Walk backwards from the end date checking that all hours are available
            thisHour = endDateTime
            ' The backward walk finds the last hour that needs work. Complete hours that lie
            ' between the first and last are still included in the range passed to AutoSchedule.
            While thisHour >= startDateTime
                Dim hourStartItem = allHoursStartItems.FirstOrDefault(Function(p) p.HourStartUtc = thisHour)

                If hourStartItem Is Nothing Then
                    'Not available because it is missing from the log
                    lastMissingHour = thisHour

                    Exit While

                ElseIf stationLog.StationSettings.IsAdvertScheduleOrImportEnabled AndAlso Not hourStartItem.AdvertsMerged Then
                    'If adverts are enabled, then check that the adverts have been merged
                    lastMissingHour = thisHour

                    Exit While

                End If

                'Move on to the previous hour 
                thisHour -= TimeSpan.FromHours(1)
            End While


            If Not lastMissingHour.HasValue Then
                UpdateScheduleAheadNextCheckDue()
                DebugLog2.Append("All hours available, all finished")
                Exit Sub
            End If

            Dim success As Boolean = False

            Const SecondsPerLoop As Double = 0.2

            AutoScheduleStartCountDownCaption = ""
            AutoScheduleStatus = AutoScheduleStatusEnum.Pending

            Dim startTimeUtc = DateTime.UtcNow
            Dim endTimeUtc = startTimeUtc.AddSeconds(10)
            ' This is a 10-second countdown updated every 0.2 s. Cancelling the token ends it
            ' through the TaskCanceledException handler. Other exceptions are swallowed and the
            ' loop continues.
            While DateTime.UtcNow <= endTimeUtc

                Try
                    AutoScheduleStartCountDownCaption = RoundUpToSecond(endTimeUtc - DateTime.UtcNow).TotalSeconds.ToString
                    Await Task.Delay(TimeSpan.FromSeconds(SecondsPerLoop), ct)

                Catch ex As Threading.Tasks.TaskCanceledException
                    'This will happen when cancellation is requested by a pause, stop or the user pressing the stop button
                    DebugLog2.Append("Waiting cancelled, exiting,")
                    Exit Sub
                Catch ex As Exception
                    'another reason to exit this shouldn't happen
                End Try

            End While

            'If the database or Qae has gone away there is no need to continue.
            If _MyriadDatabase Is Nothing OrElse _Qae Is Nothing Then

                DebugLog2.Append("Waiting cancelled, exiting,")

                Exit Sub

            End If

            AutoScheduleStatus = AutoScheduleStatusEnum.Running

            _IsAutoSchedulingProgressVisible = False

            If AppCallback IsNot Nothing Then
                ' Without AppCallback no progress bar is requested, and the params get Nothing as
                ' their progress.
                _AutoSchedulingProgress = AppCallback.RequestDockedProgressBar(Me, IAppCallback.RequestProgressBarStyleEnum.ProgressBarOnly)
                _AutoSchedulingProgress.ShowSuccess = True
                _AutoSchedulingProgress.MultiLineCaption = String.Format(MyriadDatabaseCore6.My.Resources.DatabaseResources.Scheduling0To1Text, firstMissingHour.Value.ToLocalTime.ToString("g"), lastMissingHour.Value.ToLocalTime.ToString("g"))
            End If

            Dim autoSchedule = New AutoSchedule(_MyriadDatabase, Qae.StationId, Nothing)
            Dim autoScheduleParams = New AutoSchedule.AutoScheduleParams(Me, firstMissingHour.Value, lastMissingHour.Value, ScheduleReasonEnum.ScheduleAhead, _Qae?.QaeState, Nothing)
            autoScheduleParams.Progress = _AutoSchedulingProgress

            autoScheduleParams.SilentMode = True

            autoScheduleParams.CurrentUser = My.Application?.CurrentUser

            'Fetch the settings from the default preset first, undoing any settings that might have been made manually by the user before
            Await autoSchedule.SetParamsFromDefaultSchedulePresetAsync(autoScheduleParams, False)

            ' These overrides must come after the preset has been applied above, or the preset
            ' values would replace them.
            If Not anyMissingHours Then

                'There are no missing hours at the start of the range, just adverts, so adjust the settings so that it doesn't start rescheduling, recording or importing and deleting stuff
                'This will speed up real-time playout scheduling operations and avoid deleting the most accurate data
                autoScheduleParams.TryCopyFromParent = False
                autoScheduleParams.TryLogImport = False
                autoScheduleParams.TryMyriadSchedule = False
                autoScheduleParams.ScheduleMainLog = False

            End If

            Dim result = Await autoSchedule.AutoScheduleAsync(autoScheduleParams, Nothing)

            success = result.SchedulingResult

            ' The next check time is recalculated only on success.
            If success Then

                'Find out when the system thinks it should next start scheduling
                UpdateScheduleAheadNextCheckDue()
            End If

            ' The event is recorded only when AutoScheduleAsync returns. Earlier exits and
            ' exceptions skip it.
            _MetricsWatcher.TrackEvent("CheckScheduleAhead", Metrics.GetPropertiesFromPairsArray({"Success", success.ToString}), Nothing)

        Catch ex As Exception
            DebugLog2.Append("CheckScheduleAhead failed: " & ex.ToString)
        Finally
            ' The progress bar is handed back here so it is released even when scheduling throws.
            If _AutoSchedulingProgress IsNot Nothing Then
                AppCallback?.ReleaseDockedProgressBar(Me, _AutoSchedulingProgress)
                _AutoSchedulingProgress = Nothing
            End If

            _IsAutoSchedulingProgressVisible = False
            AutoScheduleStatus = AutoScheduleStatusEnum.Off
            AutoScheduleStartCountDownCaption = ""
            CheckScheduleAheadActive.Release()

            DebugLog2.Exit()
        End Try

    End Sub


#End Region

End Class
