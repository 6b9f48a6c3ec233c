' Turns text command lines into actions on the Qae, the log view, the media players and the
' favourites set, and returns a PerformResult that pairs a result code with a resource message.
' One method tests the line by case-insensitive prefix in a fixed order. LOG and DASHBOARD
' commands are tried only when the first active station has a Qae, then PLAYER commands, then IC
' or INSTANTCART commands. Each branch checks its preconditions in turn (engine running, items
' present, a log view tile open, indices in range) and returns at the first failure, logging the
' exit through BRDebug. A line that no branch takes ends at a final unknown-command result.
Imports GaldeLio.Common6
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.UI
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Commands
Imports GaldeLio.MyriadPlayoutCore6.UI
Imports CommandResources = GaldeLio.MyriadPlayout6.My.Resources.CommandResources
Imports FavouritesResources = GaldeLio.MyriadPlayout6.My.Resources.FavouritesResources

Namespace Commands

Partial Public Class Processor
    Inherits ProcessorBase

    ''' <summary>
    ''' Returns from the first branch that takes the line, so the order of the branches decides
    ''' which one wins. Matching uses StartsWith, so any text after a recognised prefix is ignored:
    ''' "log go now" behaves like "LOG GO". The caption and reason parameters are not read here.
    ''' </summary>
    Public Overrides Async Function HandleLegacyCommandAsync(commandLine As String, commandCaption As String, reason As String) As Task(Of PerformResult)
        BRDebug.EnterMethod()

        ' Empty, Nothing or whitespace-only lines are rejected before any prefix test, so the
        ' later IndexOf and Substring calls have text to work on.
        If String.IsNullOrWhiteSpace(commandLine) Then
            BRDebug.ExitMethod("failed, no commandLine")
            Return New PerformResult(PerformResult.ResultEnum.NoCommandline, CommandResources.LegacyCommandNoCommandLineText)
        End If

        ' Only the first station that ActiveStations.Values yields is used. With no stations, or a
        ' station without a Qae, every LOG and DASHBOARD line skips this block and ends at the
        ' unknown-command result.
        Dim engineInfo As ActiveStationInfo = My.Application.ActiveStations.Values.FirstOrDefault()
        If engineInfo?.Qae IsNot Nothing Then
            Dim qaeInstance As QnxtAudioEngine = engineInfo.Qae

            ' Passes a go press tagged as a legacy command to the engine, with no running or empty
            ' check first; the Boolean it returns maps straight to Success or Fail.
            If commandLine.StartsWith("LOG GO", StringComparison.InvariantCultureIgnoreCase) Then
                Dim result As Boolean = Await qaeInstance.GoPressedAsync(QnxtAudioEngine.QaeGoReasonEnum.LegacyCommand).ConfigureAwait(False)
                BRDebug.ExitMethod("result: {0}", result.ToString)
                Return New PerformResult(If(result, PerformResult.ResultEnum.Success, PerformResult.ResultEnum.Fail))

            ElseIf commandLine.StartsWith("LOG DUMPCURRENT", StringComparison.InvariantCultureIgnoreCase) _
              OrElse commandLine.StartsWith("DASHBOARD DUMPCURRENT", StringComparison.InvariantCultureIgnoreCase) Then
                ' The dump branches share one shape: the engine must be running and hold at least
                ' one item, the target slot must exist, and the item in it must carry a LogItem
                ' with a nonzero Reference. DUMPCURRENT aims at slot 0.
                If qaeInstance.QaeState Is Nothing OrElse Not qaeInstance.QaeState.IsRunning Then
                    BRDebug.ExitMethod("QAE is not running")
                    Return New PerformResult(PerformResult.ResultEnum.AutomateNotRunning, CommandResources.QaeNotRunningText)
                ElseIf qaeInstance.ActiveItems.ItemsCount <= 0 Then
                    BRDebug.ExitMethod("failed, nothing currently in qae")
                    Return New PerformResult(PerformResult.ResultEnum.Fail, CommandResources.QaeCurrentlyEmptyText)
                End If
                Dim itemIndex As Integer = 0
                If Not itemIndex.IsInRange(0, qaeInstance.ActiveItems.ItemsCount - 1) Then
                    BRDebug.ExitMethod("failed, no current item")
                    Return New PerformResult(PerformResult.ResultEnum.Fail, CommandResources.NotValidQaeItemindexText)
                End If
                ' Items without a LogItem, or whose LogItem Reference is 0, are refused as not
                ' dumpable before DumpItemAsync is called.
                If qaeInstance.ActiveItems.QaeItems(itemIndex).LogItem Is Nothing _
                OrElse qaeInstance.ActiveItems.QaeItems(itemIndex).LogItem.Reference = 0 Then
                    BRDebug.ExitMethod("failed, not a dumpable item")
                    Return New PerformResult(PerformResult.ResultEnum.Fail, CommandResources.QaeItemNotDumpableText)
                End If
                ' Dumps with the Normal dump type; the engine's Boolean answer decides Success or
                ' Fail.
                Dim result As Boolean = Await qaeInstance.DumpItemAsync(itemIndex, QaeBase.DumpTypeEnum.Normal, True).ConfigureAwait(False)

                BRDebug.ExitMethod("result: {0}", result.ToString)
                Return New PerformResult(If(result, PerformResult.ResultEnum.Success, PerformResult.ResultEnum.Fail))

            ElseIf commandLine.StartsWith("LOG DUMPNEXT", StringComparison.InvariantCultureIgnoreCase) _
              OrElse commandLine.StartsWith("DASHBOARD DUMPNEXT", StringComparison.InvariantCultureIgnoreCase) Then
                ' Same checks as DUMPCURRENT, aimed at slot 1.
                If qaeInstance.QaeState Is Nothing OrElse Not qaeInstance.QaeState.IsRunning Then
                    BRDebug.ExitMethod("QAE is not running")
                    Return New PerformResult(PerformResult.ResultEnum.Fail, CommandResources.QaeNotRunningText)
                ElseIf qaeInstance.ActiveItems.ItemsCount <= 0 Then
                    BRDebug.ExitMethod("failed, nothing currently in qae")
                    Return New PerformResult(PerformResult.ResultEnum.Fail, CommandResources.QaeCurrentlyEmptyText)
                End If
                Dim itemIndex As Integer = 1
                ' Slot 1 exists only when ItemsCount is at least 2. With ItemsCount 1 the allowed
                ' range is 0..0, so 1 fails and the no-next-item message is returned.
                If Not itemIndex.IsInRange(0, qaeInstance.ActiveItems.ItemsCount - 1) Then
                    BRDebug.ExitMethod("failed, no next item")
                    Return New PerformResult(PerformResult.ResultEnum.Fail, CommandResources.QaeNoNextItemText)
                End If
                If qaeInstance.ActiveItems.QaeItems(itemIndex).LogItem Is Nothing _
                OrElse qaeInstance.ActiveItems.QaeItems(itemIndex).LogItem.Reference = 0 Then
                    BRDebug.ExitMethod("failed, not a dumpable item")
                    Return New PerformResult(PerformResult.ResultEnum.Fail, CommandResources.QaeItemNotDumpableText)
                End If
                Dim result As Boolean = Await qaeInstance.DumpItemAsync(itemIndex, QaeBase.DumpTypeEnum.Normal, True).ConfigureAwait(False)

                BRDebug.ExitMethod("result: {0}", result.ToString)
                Return New PerformResult(If(result, PerformResult.ResultEnum.Success, PerformResult.ResultEnum.Fail))

            ElseIf commandLine.StartsWith("LOG DUMPLATER", StringComparison.InvariantCultureIgnoreCase) _
              OrElse commandLine.StartsWith("DASHBOARD DUMPLATER", StringComparison.InvariantCultureIgnoreCase) Then
                If qaeInstance.QaeState Is Nothing OrElse Not qaeInstance.QaeState.IsRunning Then
                    BRDebug.ExitMethod("QAE is not running")
                    Return New PerformResult(PerformResult.ResultEnum.AutomateNotRunning, CommandResources.QaeNotRunningText)
                ElseIf qaeInstance.ActiveItems.ItemsCount <= 0 Then
                    BRDebug.ExitMethod("failed, nothing currently in qae")
                    Return New PerformResult(PerformResult.ResultEnum.Fail, CommandResources.QaeCurrentlyEmptyText)
                End If
                Dim itemIndex As Integer = 2
                ' Slot 2 needs at least three items: ItemsCount 2 gives the range 0..1, which
                ' rejects 2.
                If Not itemIndex.IsInRange(0, qaeInstance.ActiveItems.ItemsCount - 1) Then
                    BRDebug.ExitMethod("failed, no later item")
                    Return New PerformResult(PerformResult.ResultEnum.Fail, CommandResources.QaeNoLaterItemText)
                End If
                If qaeInstance.ActiveItems.QaeItems(itemIndex).LogItem Is Nothing _
                OrElse qaeInstance.ActiveItems.QaeItems(itemIndex).LogItem.Reference = 0 Then
                    BRDebug.ExitMethod("failed, not a dumpable item")
                    Return New PerformResult(PerformResult.ResultEnum.Fail, CommandResources.QaeItemNotDumpableText)
                End If
                Dim result As Boolean = Await qaeInstance.DumpItemAsync(itemIndex, QaeBase.DumpTypeEnum.Normal, True).ConfigureAwait(False)

                BRDebug.ExitMethod("result: {0}", result.ToString)
                Return New PerformResult(If(result, PerformResult.ResultEnum.Success, PerformResult.ResultEnum.Fail))

            ElseIf commandLine.StartsWith("LOG PRECUE", StringComparison.InvariantCultureIgnoreCase) Then
                ' PRECUE needs only a running engine; the item count is not checked.
                If qaeInstance.QaeState Is Nothing OrElse Not qaeInstance.QaeState.IsRunning Then
                    BRDebug.ExitMethod("QAE is not running")
                    Return New PerformResult(PerformResult.ResultEnum.AutomateNotRunning, CommandResources.QaeNotRunningText)
                End If

                Dim result As Boolean = True
                ' The outcome of the awaited call is not inspected. Result stays True, so Success
                ' is reported whenever the call completes without throwing.
                Await qaeInstance.CheckEnoughMediaItemsFullyCuedAsync(True).ConfigureAwait(False)

                BRDebug.ExitMethod("result: {0}", result.ToString)
                Return New PerformResult(If(result, PerformResult.ResultEnum.Success, PerformResult.ResultEnum.Fail))

            ElseIf commandLine.StartsWith("LOG TOGGLEENDING", StringComparison.InvariantCultureIgnoreCase) Then
                If qaeInstance.QaeState Is Nothing OrElse Not qaeInstance.QaeState.IsRunning Then
                    BRDebug.ExitMethod("QAE is not running")
                    Return New PerformResult(PerformResult.ResultEnum.AutomateNotRunning, CommandResources.QaeNotRunningText)
                ElseIf qaeInstance.ActiveItems.ItemsCount <= 0 Then
                    BRDebug.ExitMethod("failed, nothing currently in qae")
                    Return New PerformResult(PerformResult.ResultEnum.Fail, CommandResources.QaeCurrentlyEmptyText)
                End If
                Dim itemIndex As Integer = 0
                If Not itemIndex.IsInRange(0, qaeInstance.ActiveItems.ItemsCount - 1) Then
                    BRDebug.ExitMethod("failed, no current item")
                    Return New PerformResult(PerformResult.ResultEnum.Fail, CommandResources.QaeNoCurrentItemText)
                End If
                ' Toggling needs the current item to have a LogItem and a chain type. The toggle
                ' then goes through the engine's command object, is not awaited, and Success is
                ' reported without any answer from it.
                If qaeInstance.ActiveItems.QaeItems(itemIndex).LogItem Is Nothing OrElse qaeInstance.ActiveItems.QaeItems(itemIndex).HasChainType = False Then
                    BRDebug.ExitMethod("failed, not a toggleable item")
                    Return New PerformResult(PerformResult.ResultEnum.Fail, CommandResources.QaeItemNotToggleableText)
                End If
                Dim result As Boolean = True

                qaeInstance.ToggleItemChainTypeCommand.Execute(qaeInstance.ActiveItems.QaeItems(itemIndex))

                BRDebug.ExitMethod("result: {0}", result.ToString)
                Return New PerformResult(If(result, PerformResult.ResultEnum.Success, PerformResult.ResultEnum.Fail))

            ElseIf commandLine.StartsWith("LOG ITEM ", StringComparison.InvariantCultureIgnoreCase) Then
                ' first, capture the required guis
                Dim result As Boolean = False
                ' The first LogView tile the application finds gets the action; with none open,
                ' the command fails with PublishingCmdFailed.
                Dim foundLogView As LogView = CType(My.Application.GetFirstViewTileOfType(Of LogView), LogView)
                If foundLogView Is Nothing Then
                    BRDebug.ExitMethod("failed, no Log View available")
                    Return New PerformResult(PerformResult.ResultEnum.PublishingCmdFailed, CommandResources.NoLogViewAvailableText)
                End If
                ' lvm refers to the same view as foundLogView, so both names below act on one
                ' object.
                Dim lvm As LogView = foundLogView
                Dim foundCommand As LegacyLogItemCommandEnum = LegacyLogItemCommandEnum.Unknown
                ' The word after "LOG ITEM " is taken out by ParseLine and parsed
                ' case-insensitively into LegacyLogItemCommandEnum.
                [Enum].TryParse(Of LegacyLogItemCommandEnum)(ParseLine(commandLine, "LOG ITEM ".Length, " ", 0, True, True), True, foundCommand)
                ' A value with no Case here leaves result False and ends as Fail. Unknown returns
                ' PublishingCmdFailed with the whole line in the message.
                Select Case foundCommand
                    Case LegacyLogItemCommandEnum.Preview
                        ' Preview does not use the highlit item; it passes the Preview quick-play
                        ' mode to the view's command.
                        lvm.PreviewItemCommand.Execute(QuickPlayMediaModeEnum.Preview)
                        result = True
                    Case LegacyLogItemCommandEnum.Delete
                        ' The item commands act on the highlit item. The null-conditional passes
                        ' Nothing when VisibleLogViewItems is Nothing, and the command deals with
                        ' that case.
                        foundLogView.DeleteItemCommand.Execute(lvm.VisibleLogViewItems?.HighlitItem)
                        result = True
                    Case LegacyLogItemCommandEnum.ToggleDelete
                        foundLogView.SoftDeleteRestoreItemCommand.Execute(lvm.VisibleLogViewItems?.HighlitItem)
                        result = True
                    Case LegacyLogItemCommandEnum.ToggleEnding
                        foundLogView.ToggleItemChainTypeCommand.Execute(lvm.VisibleLogViewItems?.HighlitItem)
                        result = True
                    Case LegacyLogItemCommandEnum.Unknown
                        BRDebug.ExitMethod("failed, unknown LOG ITEM command")
                        Return New PerformResult(PerformResult.ResultEnum.PublishingCmdFailed, String.Format(CommandResources.UnknownLogItemCommandColon0Text, commandLine))
                End Select
                lvm = Nothing

                BRDebug.ExitMethod("result: {0}", result.ToString)
                Return New PerformResult(If(result, PerformResult.ResultEnum.Success, PerformResult.ResultEnum.Fail))

            ElseIf commandLine.StartsWith("LOG VIEW ", StringComparison.InvariantCultureIgnoreCase) Then
                ' first, capture the required gui
                Dim result As Boolean = False
                ' The navigation commands use the same view lookup and parsing as LOG ITEM, with
                ' the word after "LOG VIEW " naming the movement.
                Dim foundLogView As LogView = CType(My.Application.GetFirstViewTileOfType(Of LogView), LogView)
                If foundLogView Is Nothing Then
                    BRDebug.ExitMethod("failed, no Log View available")
                    Return New PerformResult(PerformResult.ResultEnum.PublishingCmdFailed, CommandResources.NoLogViewAvailableText)
                End If
                Dim foundCommand As LegacyLogViewCommandEnum = LegacyLogViewCommandEnum.Unknown
                [Enum].TryParse(Of LegacyLogViewCommandEnum)(ParseLine(commandLine, "LOG VIEW ".Length, " ", 0, True, True), True, foundCommand)
                Select Case foundCommand
                    Case LegacyLogViewCommandEnum.Home
                        ' Home jumps to now and passes DcctOther as the caller type; the other
                        ' movements take no argument.
                        foundLogView.JumpToNowCommand.Execute(DelegateCommandCallerTypeEnum.DcctOther)
                        result = True
                    Case LegacyLogViewCommandEnum.NextHour
                        foundLogView.JumpToNextHourStartCommand.Execute()
                        result = True
                    Case LegacyLogViewCommandEnum.PrevHour
                        foundLogView.JumpToPreviousHourStartCommand.Execute()
                        result = True
                    Case LegacyLogViewCommandEnum.PageUp
                        foundLogView.ScrollPageUpCommand.Execute()
                        result = True
                    Case LegacyLogViewCommandEnum.PageDown
                        foundLogView.ScrollPageDownCommand.Execute()
                        result = True
                    Case LegacyLogViewCommandEnum.ScrollUp
                        foundLogView.ScrollItemUpCommand.Execute()
                        result = True
                    Case LegacyLogViewCommandEnum.ScrollDown
                        foundLogView.ScrollItemDownCommand.Execute()
                        result = True
                    Case LegacyLogViewCommandEnum.Unknown
                        BRDebug.ExitMethod("failed, unknown LOG VIEW command")
                        Return New PerformResult(PerformResult.ResultEnum.PublishingCmdFailed, String.Format(CommandResources.UnknownLogViewCommandColon0Text, commandLine))
                End Select
                BRDebug.ExitMethod("result: {0}", result.ToString)
                Return New PerformResult(If(result, PerformResult.ResultEnum.Success, PerformResult.ResultEnum.Fail))

            End If
            ' Reached by any line that none of the LOG or DASHBOARD branches took, including every
            ' PLAYER and IC line; control goes on to the tests below.
            qaeInstance = Nothing

        End If

        ' The expected shape is PLAYER <verb> <index>[,<arg>]. For "PLAYER PREVIEWMODE 3,Force",
        ' strCommand is "PREVIEWMODE 3,Force", the first space is at 11, strParams is " 3,Force",
        ' parts are " 3" and "Force", and playerIndex becomes 3.
        If commandLine.StartsWith("PLAYER ", StringComparison.InvariantCultureIgnoreCase) Then
            Dim strCommand As String = commandLine.Substring("PLAYER ".Length)
            Dim playerIndex As Integer = 0
            Dim strParams As String = ""
            Dim parts() As String
            Dim index As Integer = strCommand.IndexOf(" ", StringComparison.CurrentCultureIgnoreCase)
            ' No space after the verb (index -1) or a leading space (index 0) means there are no
            ' parameters to read.
            If index <= 0 Then
                BRDebug.ExitMethod("failed, legacy command did not have any parameters")
                Return New PerformResult(PerformResult.ResultEnum.ParametersRequired, CommandResources.FailedLegacyCommandDidNotHaveAnyParametersText)
            End If
            ' Substring starts at the space itself, so strParams keeps a leading blank; Val skips
            ' blanks, so the index is still parsed correctly.
            strParams = strCommand.Substring(index)
            If (strParams <= "") Then
                BRDebug.ExitMethod("failed, legacy command did not have a playerIndex")
                Return New PerformResult(PerformResult.ResultEnum.ParametersRequired, FavouritesResources.CmdFailedLegacyCommandDidNotHavePlayerIndexText)
            End If
            parts = strParams.Split(","c)
            ' Val reads the leading number of the first field and gives 0 for text that is not a
            ' number, so "x" becomes 0 and the range check rejects it. CInt rounds a fractional
            ' value, so 2.6 becomes 3.
            playerIndex = CInt(Val(parts(0)))
            Dim mediaEngineInstance As MediaEngine = My.Application.MediaEngine
            ' Valid indices run from 1 to NumberPlayers inclusive, and the same number indexes
            ' Players directly below.
            If playerIndex.IsInRange(1, mediaEngineInstance.MediaPlayers.NumberPlayers) = False Then
                BRDebug.ExitMethod("failed, invalid playerIndex:{0}", playerIndex.ToString)
                Return New PerformResult(PerformResult.ResultEnum.ParametersRequired, String.Format(CommandResources.PlayerInvalidPlayerIndexColonText, playerIndex.ToString))
            End If
            Dim player As MediaPlayerBase = mediaEngineInstance.MediaPlayers.Players(playerIndex)
            ' CLOSE and EJECT are handled before the empty-player check, so they also act on a
            ' player with no media loaded.
            If strCommand.StartsWith("CLOSE ", StringComparison.InvariantCultureIgnoreCase) _
            Or strCommand.StartsWith("EJECT ", StringComparison.InvariantCultureIgnoreCase) Then
                If Await player.CloseAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.Remote).ConfigureAwait(False) Then
                    BRDebug.ExitMethod("success")
                    Return New PerformResult(PerformResult.ResultEnum.Success)
                Else
                    BRDebug.ExitMethod("failed")
                    Return New PerformResult(PerformResult.ResultEnum.Fail, CommandResources.PlayerFailedToCloseText)
                End If
            ElseIf strCommand.StartsWith("PREVIEWMODE ", StringComparison.InvariantCultureIgnoreCase) Then
                ' PREVIEWMODE needs a second comma-separated field that names the mode, as in
                ' "PLAYER PREVIEWMODE 2,Clear".
                If parts.Count < 2 Then
                    BRDebug.ExitMethod("failed, missing parameters")
                    Return New PerformResult(PerformResult.ResultEnum.AutomateNotRunning, CommandResources.ParametersRequiredPlayerindexPreviewmodeRequestForceClearText)
                End If
                Dim result As PlayerPreviewMode = Nothing
                ' The mode text is parsed case-insensitively into PlayerPreviewMode.
                [Enum].TryParse(parts(1), True, result)
                ' A parsed mode with no Case here leaves the Select and goes on to the checks
                ' below, where the PREVIEWMODE verb matches no further branch.
                Select Case result
                    Case PlayerPreviewMode.Unknown
                        BRDebug.ExitMethod("failed, couldn't understand previewMode")
                        Return New PerformResult(PerformResult.ResultEnum.Fail, CommandResources.CouldNotParsePreviewModeText)
                    ' Clear drops both the request and the active preview flag.
                    Case PlayerPreviewMode.Clear
                        player.RequestPreviewMode = False
                        player.PreviewMode = False
                        BRDebug.ExitMethod("success")
                        Return New PerformResult(PerformResult.ResultEnum.Success)
                    Case PlayerPreviewMode.RequestToEnter
                        player.RequestPreviewMode = True
                        ' RequestToEnter always records the request, but it switches preview on at
                        ' once only when the player is Idle and not already in preview; otherwise
                        ' only the request flag changes here.
                        If player.State.Status = MediaPlayerState.StatusEnum.Idle And Not player.PreviewMode Then
                            player.PreviewMode = True
                        End If
                        BRDebug.ExitMethod("success")
                        Return New PerformResult(PerformResult.ResultEnum.Success)
                    ' Force sets both flags whatever the player's status.
                    Case PlayerPreviewMode.Force
                        player.RequestPreviewMode = True
                        player.PreviewMode = True
                        BRDebug.ExitMethod("success")
                        Return New PerformResult(PerformResult.ResultEnum.Success)
                End Select
            End If

            ' now do the rest, where everything needs the player aimed at an existing player, so we'll check it for content
            If player.MediaId = 0 Then
                BRDebug.ExitMethod("failed, player empty:{0}", playerIndex.ToString)
                ' this command can only work if there is any content loaded
                Return New PerformResult(PerformResult.ResultEnum.Fail, CommandResources.PlayerEmptyText)
            End If

            ' Each remaining verb maps to one awaited player call tagged with the Remote action
            ' source. Its Boolean answer selects Success or a failure message specific to that
            ' verb.
            If strCommand.StartsWith("PLAY ", StringComparison.InvariantCultureIgnoreCase) Then

                Dim result As Boolean = Await player.PlayAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.Remote).ConfigureAwait(False)
                If result Then
                    BRDebug.ExitMethod("success")
                    Return New PerformResult(PerformResult.ResultEnum.Success)
                Else
                    BRDebug.ExitMethod("failed")
                    Return New PerformResult(PerformResult.ResultEnum.Fail, CommandResources.PlayerFailedToPlayText)
                End If

            ElseIf strCommand.StartsWith("CUE ", StringComparison.InvariantCultureIgnoreCase) _
            Or strCommand.StartsWith("RECUE ", StringComparison.InvariantCultureIgnoreCase) Then

                ' CUE and RECUE are the same action: both re-cue the loaded media.
                Dim result As Boolean = Await player.ReCueAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.Remote).ConfigureAwait(False)
                If result Then
                    BRDebug.ExitMethod("success")
                    Return New PerformResult(PerformResult.ResultEnum.Success)
                Else
                    BRDebug.ExitMethod("failed")
                    Return New PerformResult(PerformResult.ResultEnum.Fail, CommandResources.PlayerFailedToRecueText)
                End If

            ElseIf strCommand.StartsWith("PAUSE ", StringComparison.InvariantCultureIgnoreCase) Then

                Dim result As Boolean = Await player.PauseAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.Remote).ConfigureAwait(False)
                If result Then
                    BRDebug.ExitMethod("success")
                    Return New PerformResult(PerformResult.ResultEnum.Success)
                Else
                    BRDebug.ExitMethod("failed")
                    Return New PerformResult(PerformResult.ResultEnum.Fail, CommandResources.PlayerFailedToPauseText)
                End If

            ElseIf strCommand.StartsWith("TOGGLEPLAYPAUSE ", StringComparison.InvariantCultureIgnoreCase) Then

                ' TOGGLEPLAYPAUSE leaves the choice between play and pause to PlayPauseAsync.
                Dim result As Boolean = Await player.PlayPauseAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.Remote).ConfigureAwait(False)
                If result Then
                    BRDebug.ExitMethod("success")
                    Return New PerformResult(PerformResult.ResultEnum.Success)
                Else
                    BRDebug.ExitMethod("failed")
                    Return New PerformResult(PerformResult.ResultEnum.Fail, CommandResources.PlayerFailedToPlayPauseText)
                End If

            End If
            ' Reached when the verb matched no branch above. Since the line starts with PLAYER,
            ' the IC test below cannot match, and the unknown-command result follows.
            player = Nothing
            mediaEngineInstance = Nothing
        End If

        ' The expected shape is IC or INSTANTCART followed by a verb and a favourite index, as in
        ' "INSTANTCART PLAY 7".
        If commandLine.StartsWith("IC ", StringComparison.InvariantCultureIgnoreCase) _
        OrElse commandLine.StartsWith("INSTANTCART ", StringComparison.InvariantCultureIgnoreCase) Then
            ' lets find the space after "IC " or "INSTANTCART " so that we only do the IC string once
            Dim iIC As Integer = commandLine.IndexOf(" ", StringComparison.InvariantCultureIgnoreCase)
            ' For "IC CUE 12", the first space is at 2, strCommand is "CUE 12", the verb is "CUE"
            ' and strParams is "12". Unlike the PLAYER branch, the substring below skips the
            ' space.
            Dim strCommand As String = commandLine.Substring(iIC + 1)
            Dim index As Integer = strCommand.IndexOf(" ", StringComparison.CurrentCultureIgnoreCase)
            ' A verb with no space after it, such as "IC PLAY", has no index and is rejected.
            If index <= 0 Then
                BRDebug.ExitMethod("failed, legacy command did not have any parameters")
                Return New PerformResult(PerformResult.ResultEnum.ParametersRequired, CommandResources.FailedLegacyCommandDidNotHaveAnyParametersText)
            End If
            Dim foundCommand As LegacyICCommandEnum = LegacyICCommandEnum.Unknown
            ' The verb is parsed here, but an unrecognised verb is reported only after the index
            ' checks below pass.
            [Enum].TryParse(Of LegacyICCommandEnum)(strCommand.Substring(0, index), True, foundCommand)
            Dim strParams As String = strCommand.Substring(index + 1)
            ' A trailing space with nothing after it, as in "IC PLAY ", leaves strParams empty.
            If (strParams <= "") Then
                BRDebug.ExitMethod("failed, legacy command did not have a playerIndex")
                Return New PerformResult(PerformResult.ResultEnum.ParametersRequired, CommandResources.FailedLegacyCommandDidNotHaveFavouriteIndexText)
            End If
            Dim parts() As String = strParams.Split(","c)
            Dim favouriteIndex As Integer = 0
            favouriteIndex = CInt(Val(parts(0)))
            Dim favourites As FavouritesModel = My.Application.Favourites
            ' 1..400 is a fixed outer bound checked for every verb, so "IC FOO 999" fails on the
            ' index rather than as an unknown verb.
            If favouriteIndex.IsInRange(1, 400) = False Then
                BRDebug.ExitMethod("failed, invalid favouriteIndex:{0}", favouriteIndex.ToString)
                Return New PerformResult(PerformResult.ResultEnum.ParametersRequired, String.Format(FavouritesResources.InvalidFavouriteindexColonText, favouriteIndex))
            End If
            Select Case foundCommand
                Case LegacyICCommandEnum.Play, LegacyICCommandEnum.Cue
                    favouriteIndex = CInt(Val(parts(0)))
                    ' Play and Cue also need the index to fall within the current set's
                    ' FavouritesList count. With 24 favourites, 30 passes the 1..400 test but
                    ' fails here.
                    If favouriteIndex.IsInRange(1, favourites.CurrentSet.FavouritesList.Count) = False Then
                        BRDebug.ExitMethod("failed, invalid favouriteIndex:{0}", favouriteIndex.ToString)
                        Return New PerformResult(PerformResult.ResultEnum.ParametersRequired, String.Format(CommandResources.PlayerInvalidPlayerIndexColonText, favouriteIndex))
                    ElseIf foundCommand = LegacyICCommandEnum.Play Then
                        ' Play fires the favourite with no result to check, so Success is returned
                        ' as soon as the call returns.
                        favourites.FireFavouriteByIndex(favouriteIndex)
                        BRDebug.ExitMethod("success")
                        Return New PerformResult(PerformResult.ResultEnum.Success)
                    Else
                        ' Cue waits for the favourite to be cued; a Nothing player means it could
                        ' not be cued and is reported as a failure.
                        Dim cuedPlayer As MediaPlayerBase = Await favourites.CueFavouriteByIndexAsync(favouriteIndex, True).ConfigureAwait(False)
                        If cuedPlayer IsNot Nothing Then
                            BRDebug.ExitMethod("success")
                            Return New PerformResult(PerformResult.ResultEnum.Success)
                        Else
                            BRDebug.ExitMethod("failed")
                            Return New PerformResult(PerformResult.ResultEnum.Fail, CommandResources.PlayerFailedToPlayText)
                        End If
                    End If
                ' Any verb other than Play or Cue ends here, with the full line in the message.
                Case Else
                    BRDebug.ExitMethod("failed, unknown IC command")
                    Return New PerformResult(PerformResult.ResultEnum.PublishingCmdFailed, String.Format(CommandResources.InvalidIcCommandColonText, commandLine))
            End Select
        End If

        ' Reached by lines that no branch took: unrecognised prefixes, LOG or DASHBOARD lines when
        ' no Qae is available or no branch matched them, and PLAYER verbs that matched nothing.
        BRDebug.ExitMethod("failed, unknown command")
        Return New PerformResult(PerformResult.ResultEnum.PublishingCmdFailed, String.Format(CommandResources.InvalidCommandColonText, commandLine))
    End Function

End Class
End Namespace
