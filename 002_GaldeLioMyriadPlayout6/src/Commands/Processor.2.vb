' Handles log view commands for a station. The verb is matched case-insensitively against
' LogViewCommandTypeEnum, and the first parameter selects the station whose first log view tile
' becomes the target. Each verb is then sent to a method or command on that view. Async view
' operations are waited on synchronously, so the call returns only after they finish. Input
' problems return early with a specific PerformResult code and resource text; otherwise the
' outcome becomes CommandProcessed or GeneralFailure, and each return is preceded by a trace exit
' call.
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayout6.My.Resources
Imports GaldeLio.MyriadPlayoutCore6.Commands
Imports GaldeLio.MyriadPlayoutCore6.UI

Namespace Commands
Partial Public Class Processor
    Inherits ProcessorBase
    ''' <summary>
    ''' Index 0 of parametersArray is always the station. Index 1 carries the verb-specific
    ''' argument, a date for JumpTo or a chain type for ChangeSelectedItemChainType, and those verbs
    ''' check the array length themselves.
    ''' </summary>
    Public Overrides Function HandleLogViewCommand(objectVerb As String, parametersArray() As String) As PerformResult
        ___BRDebug.EnterMethod2(DebugMode.Auto, "", "HandleLogViewCommand", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Commands\LogViewCommands.vb", 16)

        ' A missing or whitespace-only verb is rejected first, before the parameters are looked
        ' at.
        If String.IsNullOrWhiteSpace(objectVerb) Then
            ___BRDebug.ExitMethod2(DebugMode.Auto, "failed, no Verb", "HandleLogViewCommand", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Commands\LogViewCommands.vb", 19)
            Return New PerformResult(PerformResult.ResultEnum.CommandNoVerb, CommandResources.NoVerbText)
        End If

        'for now, all log view commands seem to be verbs
        Dim verb As LogViewCommandTypeEnum = Nothing
        ' The parse ignores case, so "jumptonow" and "JumpToNow" select the same branch below.
        [Enum].TryParse(objectVerb, True, verb)

        ' Every verb needs at least the station parameter, so a Nothing or empty array fails here
        ' with NoParametersSupplied.
        If parametersArray Is Nothing OrElse parametersArray.Count < 1 Then
            ___BRDebug.ExitMethod2(DebugMode.Auto, "failed, no parameters", "HandleLogViewCommand", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Commands\LogViewCommands.vb", 37)
            Return New PerformResult(PerformResult.ResultEnum.NoParametersSupplied, GeneralResources.NoParametersText)
        End If

        Dim stationId As Integer = GetStationId(If(parametersArray.Count = 0, "", parametersArray(0)), True)

        ' Only the first log view tile found for the station is acted on. If there is none, the
        ' command fails with CommandVerbNotFound and the no-log-view text.
        Dim logView As LogView = My.Application.GetFirstViewTileOfType(Of LogView)(stationId)

        'does the target log view exist?
        If logView Is Nothing Then
            'target process object does NOT exist
            ___BRDebug.ExitMethod2(DebugMode.Auto, "failed, no Log View available", "HandleLogViewCommand", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Commands\LogViewCommands.vb", 52)
            Return New PerformResult(PerformResult.ResultEnum.CommandVerbNotFound, CommandResources.NoLogViewAvailableText)
        End If

        'capture all results into one variable
        Dim result As Boolean = False

        Select Case verb
            Case LogViewCommandTypeEnum.JumpToNow
                ' GetAwaiter().GetResult() blocks until the task completes and rethrows a failure
                ' as the original exception rather than an AggregateException. Success is reported
                ' once the wait returns.
                logView.JumpToNowAsync().GetAwaiter().GetResult()
                result = True


            Case LogViewCommandTypeEnum.JumpTo
                'jump to a specific time-date
                If parametersArray Is Nothing OrElse parametersArray.Count < 2 Then
                    ___BRDebug.ExitMethod2(DebugMode.Auto, "failed, not enough params", "HandleLogViewCommand", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Commands\LogViewCommands.vb", 67)
                    Return New PerformResult(PerformResult.ResultEnum.NoParametersSupplied, CommandResources.ParametersRequiredStationidDatetimeText)
                End If

                Dim jumpDateTime As Date = ModGeneral.ParseDate(parametersArray(1))

                ' Nothing for a Date is its default value (Date.MinValue), so a ParseDate result
                ' equal to that is treated as unparsable and rejected.
                If jumpDateTime = Nothing Then
                    ___BRDebug.ExitMethod2(DebugMode.Auto, "failed, not enough params", "HandleLogViewCommand", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Commands\LogViewCommands.vb", 73)
                    Return New PerformResult(PerformResult.ResultEnum.InvalidParameter, CommandResources.SplitDateTimeNotValidText)
                End If

                ' Here the view's own Boolean becomes the command outcome, so a jump that reports
                ' false ends as GeneralFailure.
                result = logView.JumpToAsync(jumpDateTime).GetAwaiter().GetResult()

            ' Minutes 0-29 go to half past the current hour, and 30-59 to the start of the
            ' next. For example, 10:20 goes to 10:30 and 10:45 goes to 11:00. At 23:45,
            ' AddHours(24) rolls over to midnight of the next day.
            Case LogViewCommandTypeEnum.JumpToNextHalfHour

                Dim jumpDateTime As Date = Date.Now

                If jumpDateTime.Minute < 30 Then
                    ' Rebuilding from .Date plus whole hours drops seconds and fractions, so
                    ' 10:20:45 becomes exactly 10:30:00 rather than 10:30:45.
                    jumpDateTime = jumpDateTime.Date.AddHours(jumpDateTime.Hour).AddMinutes(30)
                Else
                    jumpDateTime = jumpDateTime.Date.AddHours(jumpDateTime.Hour + 1)
                End If

                result = logView.JumpToAsync(jumpDateTime).GetAwaiter().GetResult()


            Case LogViewCommandTypeEnum.JumpToNextHour
                ' The hour-step verbs read nothing beyond the station, and success is reported
                ' once the awaited call returns.
                logView.JumpToNextHourStartAsync().GetAwaiter().GetResult()
                result = True

            Case LogViewCommandTypeEnum.JumpToPreviousHour
                logView.JumpToPreviousHourStartAsync().GetAwaiter().GetResult()
                result = True

            Case LogViewCommandTypeEnum.ScrollPageUp
                ' The scroll verbs call the view directly, without waiting on a task, and count as
                ' processed as soon as the call returns.
                logView.ScrollPageUp()
                result = True
            Case LogViewCommandTypeEnum.ScrollPageDown
                logView.ScrollPageDown()
                result = True
            Case LogViewCommandTypeEnum.ScrollItemUp
                logView.ScrollItemUpByUser()
                result = True
            Case LogViewCommandTypeEnum.ScrollItemDown
                logView.ScrollItemDownByUser()
                result = True

            Case LogViewCommandTypeEnum.Preview
                ' Preview, Cue and Play each use a single view command per action and differ only
                ' in the media mode argument: Audio, EMP or Video. Execute returns nothing to
                ' check, so these branches report success whenever it returns.
                logView.PreviewItemCommand.Execute(QuickPlayMediaModeEnum.Audio)
                result = True

            Case LogViewCommandTypeEnum.PreviewEMP
                logView.PreviewItemCommand.Execute(QuickPlayMediaModeEnum.EMP)
                result = True

            Case LogViewCommandTypeEnum.PreviewVideo
                logView.PreviewItemCommand.Execute(QuickPlayMediaModeEnum.Video)
                result = True

            Case LogViewCommandTypeEnum.Cue
                logView.CueLogItemCommand.Execute(QuickPlayMediaModeEnum.Audio)
                result = True

            Case LogViewCommandTypeEnum.CueEMP
                logView.CueLogItemCommand.Execute(QuickPlayMediaModeEnum.EMP)
                result = True

            Case LogViewCommandTypeEnum.CueVideo
                logView.CueLogItemCommand.Execute(QuickPlayMediaModeEnum.Video)
                result = True

            Case LogViewCommandTypeEnum.Play
                logView.PlayLogItemCommand.Execute(QuickPlayMediaModeEnum.Audio)
                result = True

            Case LogViewCommandTypeEnum.PlayEMP
                logView.PlayLogItemCommand.Execute(QuickPlayMediaModeEnum.EMP)
                result = True

            Case LogViewCommandTypeEnum.PlayVideo
                logView.PlayLogItemCommand.Execute(QuickPlayMediaModeEnum.Video)
                result = True

            Case LogViewCommandTypeEnum.DeleteItem
                'once again - this feels a little dodgy
                logView.DeleteItemAsync(logView.VisibleLogViewItems?.HighlitItem).GetAwaiter().GetResult()
                result = True

            Case LogViewCommandTypeEnum.ToggleSoftDeleteRestoreItem
                logView.SoftDeleteRestoreItemAsync(logView.VisibleLogViewItems?.HighlitItem).GetAwaiter().GetResult()
                result = True


            Case LogViewCommandTypeEnum.ToggleChainItem
                logView.ToggleItemChainTypeAsync(logView.VisibleLogViewItems?.HighlitItem).GetAwaiter().GetResult()

                result = True

            Case LogViewCommandTypeEnum.ChangeSelectedItemChainType

                ' Changing the chain type needs the new type at index 1, so fewer than two
                ' parameters fails here.
                If parametersArray Is Nothing OrElse parametersArray.Count < 2 Then
                    ___BRDebug.ExitMethod2(DebugMode.Auto, "failed, not enough params", "HandleLogViewCommand", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Commands\LogViewCommands.vb", 169)
                    Return New PerformResult(PerformResult.ResultEnum.NoParametersSupplied, CommandResources.ParametersRequiredStationidEndingText)
                End If


                Dim qaeChain As LogItemChainTypeEnum = LogItemChainTypeEnum.Unknown
                ' Index 1 is parsed ignoring case. On failure, the message lists the accepted
                ' chain types from ProcessorBase.GetValidLogItemChainTypesString.
                If Not [Enum].TryParse(parametersArray(1), True, qaeChain) Then
                    ___BRDebug.ExitMethod2(DebugMode.Auto, "failed, invalid chain: " & parametersArray(1), "HandleLogViewCommand", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Commands\LogViewCommands.vb", 176)
                    Return New PerformResult(PerformResult.ResultEnum.NoParametersSupplied, String.Format(CommandResources.QaeInvalidChainValidValuesAreColonText, ProcessorBase.GetValidLogItemChainTypesString()))
                End If

                logView.ChangeHighlitItemChainTypeAsync(qaeChain).GetAwaiter().GetResult()

                result = True

            'since stop case is not being handled elsewhere this may be the best area to handled it in?
            Case LogViewCommandTypeEnum.ShowSegueEditor, LogViewCommandTypeEnum.HideSegueEditor, LogViewCommandTypeEnum.ToggleSegueEditor,
                 LogViewCommandTypeEnum.SelectedItemStopOnCue, LogViewCommandTypeEnum.SelectedItemStopOnContinue, LogViewCommandTypeEnum.SelectedItemStopOnThirdClick
                ' The segue editor's state does the work on the window thread; it handles show, hide and toggle.
                Dim segueEditorCommand As New SegueEditorCommandState With {.LogViewCommand = New LogViewCommandState With {.TargetLogView = logView, .CommandType = verb}}
                ' Dispatcher.Invoke runs ApplyCommand synchronously on the dispatcher thread, so
                ' Handled is already set when the next line reads it. The view is therefore
                ' touched on that thread even when this method runs on another.
                My.Application.Dispatcher.Invoke(AddressOf segueEditorCommand.ApplyCommand)
                result = segueEditorCommand.Handled

            Case Else
                ___BRDebug.ExitMethod2(DebugMode.Auto, "failed, unknown command", "HandleLogViewCommand", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Commands\LogViewCommands.vb", 242)
                ' Verbs that reach this branch are echoed back in the message, formatted with the
                ' original text as it was received.
                Return New PerformResult(PerformResult.ResultEnum.CommandVerbNotFound, String.Format(CommandResources.InvalidVerbColonText, objectVerb))

        End Select

        ___BRDebug.ExitMethod2(DebugMode.Auto, "result: " & result.ToString(), "HandleLogViewCommand", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Commands\LogViewCommands.vb", 247)

        ' Any branch that ends with result False becomes GeneralFailure, built without a resource
        ' text.
        Return New PerformResult(If(result, PerformResult.ResultEnum.CommandProcessed, PerformResult.ResultEnum.GeneralFailure))

    End Function
End Class
End Namespace
