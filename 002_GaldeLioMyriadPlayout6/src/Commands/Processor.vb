' Runs text log commands against a station's playout log, picking the action from the verb and
' reading its arguments from a string array. HandleLogCommand first resolves the station ID in the
' first parameter and fetches that station's shared playout log, then dispatches on the verb to
' copy, delete, clear adverts from, merge adverts into, auto-schedule or re-chain hours. Each
' branch checks its own argument count, parses hour arguments with ParseDate, truncates them to
' the whole hour and hands the work to the log, AutoSchedule or MyriadLog helpers. Asynchronous
' log operations are awaited synchronously, and every outcome, including exceptions, comes back as
' a PerformResult rather than being thrown.
Imports System.Data.SqlClient
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Chains
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Commands
Namespace Commands
Partial Public Class Processor
    Inherits ProcessorBase

    ''' <summary>
    ''' Every return path calls ExitMethod2 just before returning, which keeps the debug trace
    ''' balanced with the EnterMethod2 call at entry. Parameter 0 is always the source station ID,
    ''' and later parameters depend on the verb.
    ''' </summary>
    Public Overrides Function HandleLogCommand(ByVal objectVerb As String, ByVal parametersArray() As String) As PerformResult

        Const Source As String = ""
        ___BRDebug.EnterMethod2(DebugMode, Source, "HandleLogCommand")

        ' A blank or whitespace verb is rejected before any station or log lookup is done.
        If String.IsNullOrWhiteSpace(objectVerb) Then
            ___BRDebug.ExitMethod2(DebugMode, "failed, no Verb")
            Return New PerformResult(PerformResult.ResultEnum.NoVerbGiven, My.Resources.CommandResources.NoVerbText)
        End If

        ' An empty array resolves an empty string, and a negative return covers both an unknown
        ' station and one that is not open.
        Dim lsid = GetStationId(If(parametersArray.Length = 0, "", parametersArray(0)), True)
        If lsid < 0 Then
            ___BRDebug.ExitMethod2(DebugMode, "failed, no station ID or station not open")
            Return New PerformResult(PerformResult.ResultEnum.ParameterNotValid, My.Resources.CommandResources.StationIdNotValidOrStationNotOpenText)
        End If

        ' This log is the source for CopyHour and the target of every other verb.
        Dim log = My.Application.MyriadDatabase.GetSharedPlayoutLog(lsid, True)
        If log Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode, "failed, no Log")
            Return New PerformResult(PerformResult.ResultEnum.CommandFailed, My.Resources.CommandResources.NoLogAvailableText)
        End If

        Dim logCommandType As LogCommandTypeEnum = Nothing
        Dim myLog = log
        ' The return value is not checked. A verb that fails to parse leaves the default enum
        ' value, and a value matching no Case label falls through to the CommandNotFound result at
        ' the end of the method.
        [Enum].TryParse(objectVerb, True, logCommandType)

        If parametersArray Is Nothing OrElse parametersArray.Count < 1 Then
            ___BRDebug.ExitMethod2(DebugMode, "failed, no parameters")
            Return New PerformResult(PerformResult.ResultEnum.NotEnoughParameters, My.Resources.GeneralResources.NoParametersText)
        End If
        Select Case logCommandType
            ' Parameters are 0 source station, 1 source hour, 2 destination station, 3 destination
            ' hour, and an optional 4, a Boolean switching-studio flag that defaults to False when
            ' missing or unparsable. The overwrite argument named in the comment below is not
            ' read; AddHour is always given True.
            Case LogCommandTypeEnum.CopyHour
                'logCopyloghour stationid sourceloghour deststationid destloghour switchingStudio overwrite
                If parametersArray Is Nothing OrElse parametersArray.Count < 4 Then
                    ___BRDebug.ExitMethod2(DebugMode, "failed, no parameters")
                    Return New PerformResult(PerformResult.ResultEnum.NotEnoughParameters, My.Resources.SchedulingResources.LogCopyHourCommandNoParametersErrorText)
                End If
                Try
                    ' ParseDate results are compared with Nothing, the default Date, to detect a
                    ' parse failure. The destination station is validated before the source hour,
                    ' so a bad station is reported first when both are wrong.
                    Dim sourceDateTime = ParseDate(parametersArray(1))
                    Dim destStationId = GetStationId(parametersArray(2), True)
                    If destStationId < 0 Then
                        ___BRDebug.ExitMethod2(DebugMode, "failed, no destination station ID or station not open")
                        Return New PerformResult(PerformResult.ResultEnum.ParameterNotValid, My.Resources.SchedulingResources.LogCopyHourCommandInvalidStationErrorText)
                    End If

                    Dim destDateTime = ParseDate(parametersArray(3))
                    Dim ssEnabled As Boolean = False
                    If parametersArray.Count >= 5 Then
                        Boolean.TryParse(parametersArray(4), ssEnabled)
                    End If

                    If sourceDateTime = Nothing Then
                        ___BRDebug.ExitMethod2(DebugMode, "failed, invalid source Hour")
                        Return New PerformResult(PerformResult.ResultEnum.ParameterNotValid, String.Format(My.Resources.SchedulingResources.InvalidParameterSourceloghourNotValidLogHour0Text, parametersArray(1)))
                    End If

                    ' Drops minutes and seconds so the hour start is used, for example 14:37:12
                    ' becomes 14:00:00 on the same day.
                    sourceDateTime = sourceDateTime.Date.AddHours(sourceDateTime.Hour)
                    Dim destLog = My.Application.MyriadDatabase.GetSharedPlayoutLog(destStationId, True)
                    If destLog Is Nothing Then
                        ___BRDebug.ExitMethod2(DebugMode, "failed, invalid dest station")
                        Return New PerformResult(PerformResult.ResultEnum.ParameterNotValid, String.Format(My.Resources.SchedulingResources.InvalidParameterDeststationidNotValidStation0Text, parametersArray(2)))
                    End If

                    If destDateTime = Nothing Then
                        ___BRDebug.ExitMethod2(DebugMode, "failed, invalid dest Hour")
                        Return New PerformResult(PerformResult.ResultEnum.ParameterNotValid, String.Format(My.Resources.SchedulingResources.InvalidParameterDestloghourNotValidLogHour0Text, parametersArray(3)))
                    End If

                    destDateTime = destDateTime.Date.AddHours(destDateTime.Hour)
                    ' Copying onto the same station only fails when both truncated hours match.
                    ' The same hour on a different station is allowed.
                    If lsid = destStationId AndAlso IsSameHour(sourceDateTime, destDateTime) Then
                        ___BRDebug.ExitMethod2(DebugMode, "failed, cannot copy the same hour to itself")
                        Return New PerformResult(PerformResult.ResultEnum.ParameterNotValid, String.Format(My.Resources.SchedulingResources.CannotCopySameHourOnTopItself0Text, sourceDateTime.ToString))
                    End If

                    ' The copy refuses to merge into an existing hour. Even though AddHour is
                    ' later called with overwrite set, a destination hour that already has a start
                    ' item ends the command here.
                    Dim destHourStart = destLog.ReadHourStartItem(destDateTime.ToUniversalTime, True)
                    If destHourStart IsNot Nothing Then
                        ___BRDebug.ExitMethod2(DebugMode, "failed, dest hour already exists")
                        Return New PerformResult(PerformResult.ResultEnum.CommandFailed, String.Format(My.Resources.SchedulingResources.HourAlreadyExistInDestinationStation0Text, destHourStart.ToString()))
                    End If

                    ' Reads every item of the source hour, from its hour-start index to its last
                    ' index, with all additional information loaded, so the copied items carry
                    ' full detail into AddHour.
                    Dim logItems = myLog.ReadItems(MyriadLog.GetSequenceWithHourStartIndex(sourceDateTime.ToUniversalTime), MyriadLog.GetSequenceWithLastIndex(sourceDateTime), LogItemAdditionalInfoEnum.All, "", True)
                    If logItems Is Nothing OrElse logItems.Count = 0 Then
                        ___BRDebug.ExitMethod2(DebugMode, "failed, source hour is empty")
                        Return New PerformResult(PerformResult.ResultEnum.CommandFailed, String.Format(My.Resources.SchedulingResources.SourceHourEmptyFor0Text, sourceDateTime.ToString()))
                    End If

                    Dim destHourUtc = destDateTime.ToUniversalTime
                    ' Holds the original reference time of the last cleared advert turned into a
                    ' pending placeholder. Its default value means no placeholder is open yet.
                    Dim LastCrossfadeIntroId As Date

                    ' Loops over a ToList snapshot because the loop may remove items from
                    ' logItems, which would break enumeration of the live list.
                    For Each logItem In logItems.ToList
                        With logItem
                            'if copying to a new logFileName then reset (and remove) playing bits

                            .ItemSequence = Nothing
                            ' The played, playing and auto-trim state is reset so the copy starts
                            ' as unplayed. The sequence is cleared so that AddHour can place the
                            ' item in the destination hour.
                            .PlayedDateTime = Nothing
                            .PlayedLength = Nothing
                            .PlayedLocation = 0
                            .PlayingState = 0
                            .PlayingLocation = 0
                            .AutoTrimMode = 0
                            .AutoTrim = TimeSpan.Zero
                            .AutoTrimPlayRate = 1.0
                            ' Removes only the Played bit and keeps every other status flag.
                            .ItemStatus = .ItemStatus And Not LogItemStatusEnum.Played
                            .CreatedDateTime = Date.Now
                            .LastEditLocationId = Nothing
                            .LastMajorEditAction = Nothing

                            ' Cleared adverts are only rewritten when the switching flag is set.
                            ' Any non-advert item, or any advert that is not cleared, resets the
                            ' tracker, so a later run of cleared adverts starts a new group.
                            Select Case .ItemType
                                Case MyriadItemTypes.Advert

                                    If ssEnabled Then
                                        'if this is a media item and ssEnabled then needs processing
                                        If .ItemStatus = LogItemStatusEnum.Cleared Then
                                            'if task cleared might need changing... 
                                            If LastCrossfadeIntroId = Nothing OrElse .ReferenceDateTimeUtc <> LastCrossfadeIntroId Then
                                                'new task
                                                LastCrossfadeIntroId = .ReferenceDateTimeUtc
                                                'mark as a pending item
                                                .ItemStatus = LogItemStatusEnum.Pending
                                                ' The placeholder loses its media, title, artists,
                                                ' information fields, offsets and volume points,
                                                ' leaving only the slot and its reference time.
                                                .MediaId = 0
                                                .ItemTitle = ""
                                                .ItemTitleId = 0
                                                .Artists.Clear()
                                                For ct = 1 To 6
                                                    .Information(ct) = 0
                                                    .InformationString(ct) = ""
                                                Next

                                                .StartOffset = Nothing
                                                .ExtroOffset = TimeSpan.Zero
                                                .VolumePoints = New List(Of MediaVolumePoint)
                                                .ActualLength = TimeSpan.Zero
                                            ' A further cleared advert that shares the reference
                                            ' of the open placeholder is dropped from the copy.
                                            ' For example, cleared adverts referenced 14:20,
                                            ' 14:20, 14:25 give a placeholder for 14:20, a
                                            ' removal, and a second placeholder for 14:25.
                                            ElseIf .ReferenceDateTimeUtc = LastCrossfadeIntroId Then
                                                logItems.Remove(logItem)
                                            End If
                                        Else
                                            ' The equality test above needs the status to be
                                            ' exactly Cleared once Played has been removed. An
                                            ' advert with any other status ends the current group.
                                            LastCrossfadeIntroId = Nothing
                                        End If

                                    End If


                                Case Else
                                    LastCrossfadeIntroId = Nothing
                            End Select

                            ' Runs after the advert handling, so the tracker always compares
                            ' references that have not yet been moved to the destination hour.
                            Select Case .ItemType
                                Case MyriadItemTypes.Advert, MyriadItemTypes.Network,
                                     MyriadItemTypes.Prerecorded, MyriadItemTypes.TransitionOutro, MyriadItemTypes.Song

                                    ' Keeps the minute, second and millisecond of the source
                                    ' reference and moves it onto the destination hour. For
                                    ' example, a source reference of 09:17:30.250 with a
                                    ' destination of 15:00 UTC becomes 15:17:30.250. Hours and
                                    ' days of the old reference are discarded.
                                    .ReferenceDateTimeUtc = destHourUtc.Add(New TimeSpan(0, 0, .ReferenceDateTimeUtc.Minute, .ReferenceDateTimeUtc.Second, .ReferenceDateTimeUtc.Millisecond))

                                Case MyriadItemTypes.Program
                                    If ssEnabled Then
                                        ' With the switching flag set, copied program items lose
                                        ' the Live flag while keeping their other flags.
                                        .ItemFlags = .ItemFlags And Not LogItemFlagsEnum.Live
                                    End If

                            End Select
                        End With
                    Next

                    Const overwriteDest As Boolean = True
                    ' The final text argument records the source station and hour as the origin of
                    ' the new hour.
                    Dim result = destLog.AddHour(destHourUtc, logItems, overwriteDest,
                                                 String.Format(My.Resources.GeneralResources.
                                                               CopiedFromText, myLog.StationInfo.ToString(), sourceDateTime.ToString()),
                                                 True, True)

                    ___BRDebug.ExitMethod2(DebugMode, "result: " & result.ToString)
                    ' A False result from AddHour gives CommandFailed with no message text, unlike
                    ' the validation failures above.
                    Return If(result, New PerformResult(PerformResult.ResultEnum.CommandCompleted), New PerformResult(PerformResult.ResultEnum.CommandFailed))

                Catch ex As Exception
                    ___BRDebug.ExitMethod2(DebugMode, "failed, exception:" & ex.Message)
                    ' Any exception in the copy, including one from parsing, the database or
                    ' AddHour, is turned into a CommandFailed result carrying the exception
                    ' message.
                    Return New PerformResult(PerformResult.ResultEnum.CommandFailed, String.Format(My.Resources.CommandResources.ExceptionColon0Text, ex.Message))
                End Try

            ' Parameters are 0 station and 1 log hour. The hour is passed as parsed, converted to
            ' UTC, and is not truncated to the whole hour as in the other branches.
            Case LogCommandTypeEnum.DeleteHour
                'logDeleteloghour stationId loghour
                If parametersArray Is Nothing OrElse parametersArray.Count < 2 Then
                    ___BRDebug.ExitMethod2(DebugMode, "failed, no parameters")
                    Return New PerformResult(PerformResult.ResultEnum.NotEnoughParameters, My.Resources.CommandResources.NoParametersStationIdLoghourText)
                End If
                Try
                    Dim loghour = ParseDate(parametersArray(1))
                    If loghour = Nothing Then
                        ___BRDebug.ExitMethod2(DebugMode, "failed, invalid log Hour")
                        Return New PerformResult(PerformResult.ResultEnum.ParameterNotValid, String.Format(My.Resources.CommandResources.InvalidParameterLoghourNotValidLogHourText, parametersArray(1)))
                    End If

                    ' GetAwaiter().GetResult() blocks until the deletion finishes and rethrows any
                    ' task exception as itself, so the Catch below sees the original exception.
                    Dim result = myLog.DeleteHourAsync(loghour.ToUniversalTime(), Nothing, MyriadLog.DeleteHoursParams.DeleteHoursReasonEnum.None, True).GetAwaiter().GetResult()

                    ___BRDebug.ExitMethod2(DebugMode, "result: " & result.ToString)
                    Return If(result, New PerformResult(PerformResult.ResultEnum.CommandCompleted), New PerformResult(PerformResult.ResultEnum.CommandFailed))

                Catch ex As Exception
                    ___BRDebug.ExitMethod2(DebugMode, "failed, exception:" & ex.Message)
                    Return New PerformResult(PerformResult.ResultEnum.CommandFailed, String.Format(My.Resources.CommandResources.ExceptionColon0Text, ex.Message))
                End Try

            ' Parameters are 0 station, 1 start hour and 2 end hour. Both are truncated to whole
            ' hours, and equal hours are allowed, giving a one-hour range.
            Case LogCommandTypeEnum.RemoveAllAdverts
                'logRemoveAllAdverts stationId starthour endhour
                If parametersArray Is Nothing OrElse parametersArray.Count < 3 Then
                    ___BRDebug.ExitMethod2(DebugMode, "failed, no parameters")
                    Return New PerformResult(PerformResult.ResultEnum.NotEnoughParameters, My.Resources.CommandResources.NoParametersStationIdStartLogHourEndLogHourText)
                End If
                Try
                    ' Both hours are parsed before either is checked, but a bad start hour is
                    ' reported before a bad end hour.
                    Dim startHour = ParseDate(parametersArray(1))
                    Dim endHour = ParseDate(parametersArray(2))
                    If startHour = Nothing Then
                        ___BRDebug.ExitMethod2(DebugMode, "failed, invalid start Hour")
                        Return New PerformResult(PerformResult.ResultEnum.ParameterNotValid, String.Format(My.Resources.CommandResources.InvalidParameterStartloghourNotValidLogHour0Text, parametersArray(1)))
                    End If
                    startHour = startHour.Date.AddHours(startHour.Hour)
                    If endHour = Nothing Then
                        ___BRDebug.ExitMethod2(DebugMode, "failed, invalid end Hour")
                        Return New PerformResult(PerformResult.ResultEnum.ParameterNotValid, String.Format(My.Resources.CommandResources.InvalidParameterEndloghourNotValidLogHourText, parametersArray(2)))
                    End If

                    endHour = endHour.Date.AddHours(endHour.Hour)
                    ' The range is checked only after truncation, so 10:50 to 10:05 on the same
                    ' day both become 10:00 and pass.
                    If startHour > endHour Then
                        ___BRDebug.ExitMethod2(DebugMode, "failed, start hour is after end")
                        Return New PerformResult(PerformResult.ResultEnum.ParameterNotValid, String.Format(My.Resources.CommandResources.CannotUseStartLoghourAfterEndLoghourText, startHour.ToString(), endHour.ToString()))
                    End If

                    ' The hours go to the log in UTC, and the call is awaited synchronously.
                    ' Success is read from the result's Success property rather than from a plain
                    ' Boolean.
                    Dim result = myLog.RemoveAdvertsAsync(New MyriadLog.RemoveAdvertsParams(startHour.ToUniversalTime(), endHour.ToUniversalTime(), True, Nothing, ScheduleReasonEnum.Auto), Nothing, True).GetAwaiter().GetResult()
                    ___BRDebug.ExitMethod2(DebugMode, "result: " & result.ToString)
                    Return If(result.Success, New PerformResult(PerformResult.ResultEnum.CommandCompleted), New PerformResult(PerformResult.ResultEnum.CommandFailed))
                Catch ex As Exception
                    ___BRDebug.ExitMethod2(DebugMode, "failed, exception:" & ex.Message)
                    Return New PerformResult(PerformResult.ResultEnum.CommandFailed, String.Format(My.Resources.CommandResources.ExceptionColon0Text, ex.Message))
                End Try

            ' Uses the same station, start hour and end hour validation as RemoveAllAdverts.
            Case LogCommandTypeEnum.MergeAdverts
                'logMergeAdverts stationId starthour endhour
                If parametersArray Is Nothing OrElse parametersArray.Count < 3 Then
                    ___BRDebug.ExitMethod2(DebugMode, "failed, no parameters")
                    Return New PerformResult(PerformResult.ResultEnum.NotEnoughParameters, My.Resources.CommandResources.NoParametersStationIdStartLogHourEndLogHourText)
                End If
                Try
                    Dim startHour = ParseDate(parametersArray(1))
                    Dim endHour = ParseDate(parametersArray(2))
                    If startHour = Nothing Then
                        ___BRDebug.ExitMethod2(DebugMode, "failed, invalid start Hour")
                        Return New PerformResult(PerformResult.ResultEnum.ParameterNotValid, String.Format(My.Resources.CommandResources.InvalidParameterStartloghourNotValidLogHour0Text, parametersArray(1)))
                    End If
                    startHour = startHour.Date.AddHours(startHour.Hour)
                    If endHour = Nothing Then
                        ___BRDebug.ExitMethod2(DebugMode, "failed, invalid end Hour")
                        Return New PerformResult(PerformResult.ResultEnum.ParameterNotValid, String.Format(My.Resources.CommandResources.InvalidParameterEndloghourNotValidLogHourText, parametersArray(2)))
                    End If
                    endHour = endHour.Date.AddHours(endHour.Hour)
                    If startHour > endHour Then
                        ___BRDebug.ExitMethod2(DebugMode, "failed, start hour is after end")
                        Return New PerformResult(PerformResult.ResultEnum.ParameterNotValid, String.Format(My.Resources.CommandResources.CannotUseStartLoghourAfterEndLoghourText, startHour.ToString(), endHour.ToString()))
                    End If

                    ' Merge reporting is set to None, and the outcome text comes from the result
                    ' object instead.
                    Dim result = myLog.MergeAdvertLogAsync(New MyriadLog.MergeAdvertLogsParams(startHour.ToUniversalTime(), endHour.ToUniversalTime(), True, Nothing, ScheduleReasonEnum.Auto), MyriadLog.ImportLogReportingEnum.None, Nothing).GetAwaiter().GetResult()
                    Dim tmp = result.Success

                    ___BRDebug.ExitMethod2(DebugMode, "result: " & result.GetResultsString)
                    ' Unlike the other verbs, both the success and the failure results carry the
                    ' merge summary text.
                    Return If(tmp, New PerformResult(PerformResult.ResultEnum.CommandCompleted, result.GetResultsString()), New PerformResult(PerformResult.ResultEnum.CommandFailed, result.GetResultsString()))

                Catch ex As Exception
                    ___BRDebug.ExitMethod2(DebugMode, "failed, exception:" & ex.Message)
                    Return New PerformResult(PerformResult.ResultEnum.CommandFailed, String.Format(My.Resources.CommandResources.ExceptionColon0Text, ex.Message))
                End Try

            ' Uses the same station, start hour and end hour validation as the advert verbs before
            ' scheduling the range.
            Case LogCommandTypeEnum.AutoSchedule
                'logAutoSchedule stationId starthour endhour
                If parametersArray Is Nothing OrElse parametersArray.Count < 3 Then
                    ___BRDebug.ExitMethod2(DebugMode, "failed, no parameters")
                    Return New PerformResult(PerformResult.ResultEnum.NotEnoughParameters, My.Resources.CommandResources.NoParametersStationIdStartLogHourEndLogHourText)
                End If
                Try
                    Dim startHour = ParseDate(parametersArray(1))
                    Dim endHour = ParseDate(parametersArray(2))
                    If startHour = Nothing Then
                        ___BRDebug.ExitMethod2(DebugMode, "failed, invalid start Hour")
                        Return New PerformResult(PerformResult.ResultEnum.ParameterNotValid, String.Format(My.Resources.CommandResources.InvalidParameterStartloghourNotValidLogHour0Text, parametersArray(1)))
                    End If
                    startHour = startHour.Date.AddHours(startHour.Hour)
                    If endHour = Nothing Then
                        ___BRDebug.ExitMethod2(DebugMode, "failed, invalid end Hour")
                        Return New PerformResult(PerformResult.ResultEnum.ParameterNotValid, String.Format(My.Resources.CommandResources.InvalidParameterEndloghourNotValidLogHourText, parametersArray(2)))
                    End If
                    endHour = endHour.Date.AddHours(endHour.Hour)
                    If startHour > endHour Then
                        ___BRDebug.ExitMethod2(DebugMode, "failed, start hour is after end")
                        Return New PerformResult(PerformResult.ResultEnum.ParameterNotValid, String.Format(My.Resources.CommandResources.CannotUseStartLoghourAfterEndLoghourText, startHour.ToString(), endHour.ToString()))
                    End If

                    ' A new scheduler is built for each command and bound to the source station
                    ' ID.
                    Dim scheduler = New AutoSchedule(My.Application.MyriadDatabase, lsid, Nothing)
                    ' Runs in silent mode with the application's current user. The
                    ' null-conditional operator yields Nothing for the user when My.Application is
                    ' Nothing, and SchedulingResult decides the outcome.
                    Dim result = scheduler.AutoSchedule(New AutoSchedule.AutoScheduleParams(Me,
                                                            startHour.ToUniversalTime, endHour.ToUniversalTime, ScheduleReasonEnum.Auto, Nothing, Nothing) With
                                                        {.SilentMode = True, .CurrentUser = My.Application?.CurrentUser}).SchedulingResult

                    ___BRDebug.ExitMethod2(DebugMode, "result: " & result.ToString)
                    Return If(result, New PerformResult(PerformResult.ResultEnum.CommandCompleted), New PerformResult(PerformResult.ResultEnum.CommandFailed))

                Catch ex As Exception
                    ___BRDebug.ExitMethod2(DebugMode, "failed, exception:" & ex.Message)
                    Return New PerformResult(PerformResult.ResultEnum.CommandFailed, String.Format(My.Resources.CommandResources.ExceptionColon0Text, ex.Message))
                End Try

            ' Parameters are 0 station, 1 log hour and 2 chain type. The comment below names the
            ' command differently, but the parameters read are these.
            Case LogCommandTypeEnum.SetHourChainType
                'logSetHourToStopAuto logHour chainType
                If parametersArray Is Nothing OrElse parametersArray.Count < 3 Then
                    ___BRDebug.ExitMethod2(DebugMode, "failed, no parameters")
                    Return New PerformResult(PerformResult.ResultEnum.NotEnoughParameters, My.Resources.CommandResources.NoParametersStationIdLoghourChaintypeText)
                End If

                Try
                    Dim loghour = ParseDate(parametersArray(1))
                    If loghour = Nothing Then
                        ___BRDebug.ExitMethod2(DebugMode, "failed, invalid log Hour")
                        Return New PerformResult(PerformResult.ResultEnum.ParameterNotValid, String.Format(My.Resources.CommandResources.InvalidParameterLoghourNotValidLogHourText, parametersArray(1)))
                    End If

                    Dim chainType As LogItemChainTypeEnum
                    ' The chain type is parsed without regard to case. Enum.TryParse also accepts
                    ' numeric text, so a number that is not a defined member still passes this
                    ' check.
                    If Not System.Enum.TryParse(parametersArray(2), True, chainType) Then
                        ___BRDebug.ExitMethod2(DebugMode, "failed, invalid chainType")
                        Return New PerformResult(PerformResult.ResultEnum.ParameterNotValid, String.Format(My.Resources.CommandResources.InvalidParameterChaintypeMustBeStopOrAutoSuppliedColonText, parametersArray(2)))
                    End If

                    ' Truncated only after the chain type is validated, so a bad chain type is
                    ' reported even when the hour is also wrong.
                    loghour = loghour.Date.AddHours(loghour.Hour)
                    ' The whole hour is located through its hour-start item. A missing hour fails
                    ' before any items are touched.
                    Dim hour = myLog.ReadHourStartItem(loghour.ToUniversalTime(), True)
                    If hour Is Nothing Then
                        ___BRDebug.ExitMethod2(DebugMode, "failed, hour not found")
                        Return New PerformResult(PerformResult.ResultEnum.CommandFailed, String.Format(My.Resources.CommandResources.LogHourCouldNotFoundText, loghour))
                    End If

                    ' Builds a sequence from the hour item's own base and reference with index 0,
                    ' and asks the log to apply the chain type to every item in that hour.
                    Dim res = myLog.SetAllItemsInHourChainTypeAsync(New LogItemSequence(hour.SequenceBase, 0, hour.Reference), chainType, True).GetAwaiter().GetResult()
                    ___BRDebug.ExitMethod2(DebugMode, "result: " & res.ToString)
                    Return If(res, New PerformResult(PerformResult.ResultEnum.CommandCompleted), New PerformResult(PerformResult.ResultEnum.CommandFailed))

                Catch ex As Exception
                    ___BRDebug.ExitMethod2(DebugMode, "failed, exception:" & ex.Message)
                    Return New PerformResult(PerformResult.ResultEnum.CommandFailed, String.Format(My.Resources.CommandResources.ExceptionColon0Text, ex.Message))
                End Try

        End Select

        ' Reached when the parsed verb matches none of the Case labels. The original verb text is
        ' echoed in the message.
        ___BRDebug.ExitMethod2(DebugMode, "failed, unknown command")
        Return New PerformResult(PerformResult.ResultEnum.CommandNotFound, String.Format(My.Resources.CommandResources.InvalidVerbColonText, objectVerb))

    End Function

End Class
End Namespace
