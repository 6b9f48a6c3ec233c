' Handles the Players family of commands for a station: it takes a verb and a positional string
' array whose first element names the station, and returns a PerformResult. It then picks the
' media engine, which is that station's engine when an id resolves and the application-level
' engine otherwise. A first Select answers engine-wide queries at once. A second Select either
' resolves a target MediaPlayerBase (by player index, or by media id with a database read) or
' performs settings verbs such as CloseAll, SetVolume, SetPreviewMode, SetDucked, MuteAll and
' UnMuteAll and returns right there. A final Select then runs the play, pause, fade, cue, loop or
' close action on the resolved player, sharing the Player, itemMediaId and theItem locals filled
' earlier.
Imports GaldeLio.MyriadPlayoutCore6.Commands
Imports GaldeLio.MyriadPlayoutCore6.Commands.ProcessorBase
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.MediaPlayerState
Imports GaldeLio.MyriadCore6
Imports GaldeLio.Common6
Imports System.Threading
Imports GaldeLio.MyriadMediaEngineCore6.MediaPlayers
Imports Newtonsoft.Json
Imports CommandResources = GaldeLio.MyriadPlayout6.My.Resources.CommandResources
Imports DatabaseResources = GaldeLio.MyriadPlayout6.My.Resources.DatabaseResources
Imports GeneralResources = GaldeLio.MyriadPlayout6.My.Resources.GeneralResources
Imports MediaResources = GaldeLio.MyriadPlayout6.My.Resources.MediaResources

Namespace Commands

Partial Public Class Processor

    Inherits ProcessorBase

#Region "Handle <station> Players commands"

    ''' <summary>
    ''' Entry point for a Players verb; objectVerb is matched case-insensitively against
    ''' PlayersCommandTypeEnum, and parametersArray holds the station id at index 0 followed by
    ''' verb-specific values such as player index, media id, fade duration in milliseconds and
    ''' volume percentage.
    ''' </summary>
    Public Overrides Async Function HandlePlayersCommandAsync(objectVerb As String, parametersArray As String()) As Task(Of PerformResult)

        ' Every return below is preceded by a matching ExitMethod2 call carrying a short outcome
        ' text, so a new return path should keep that pairing for the debug trace.
        ___BRDebug.EnterMethod2(DebugMode.Commands, "")

        ' A blank or whitespace verb is rejected before any station or engine lookup, so no engine
        ' state is touched for it.
        If String.IsNullOrWhiteSpace(objectVerb) Then
            ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, no Verb")
            Return New PerformResult(PerformResult.ResultEnum.NoVerb, CommandResources.NoVerbText)
        End If

        Dim cmdType As PlayersCommandTypeEnum = 0
        ' The TryParse result is ignored; on failure cmdType is set to the enum's zero value, and
        ' numeric text such as "3" parses to that underlying value. Unmatched values reach one of
        ' the Case Else branches, which report the verb as unrecognised.
        [Enum].TryParse(objectVerb, True, cmdType)

        ' Swapping Nothing for an empty array lets the station lookup and every later Count check
        ' run without null tests; an empty array gives GetStationId an empty string.
        If parametersArray Is Nothing Then
            parametersArray = New String() {}
        End If

        '- get the station
        Dim stationID = GetStationId(If(parametersArray.Count = 0, "", parametersArray(0)), False)
        Dim mediaEngine As MediaEngine

        ' GetStationId receives the first parameter, or an empty string when there are none. A
        ' negative result means no specific station, so the application's own media engine is used
        ' instead of an entry from ActiveStations.
        If stationID < 0 Then
            mediaEngine = My.MyWpfExtension.Application.MediaEngine
        Else
            Dim actStation As ActiveStationInfo = Nothing
            ' A station id that resolves but is not in ActiveStations is reported as not open; the
            ' null-conditional check that follows also covers a dictionary entry whose value or
            ' engine is Nothing.
            If Not My.MyWpfExtension.Application.ActiveStations.TryGetValue(stationID, actStation) Then
                ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, station not open")
                Return New PerformResult(PerformResult.ResultEnum.InvalidParam, DatabaseResources.StationNotOpenText)
            End If
            ' check if you have a mediaengine
            If actStation?.MediaEngine Is Nothing Then
                ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, station does not have a Media Engine")
                Return New PerformResult(PerformResult.ResultEnum.InvalidParam, CommandResources.StationDoesNotHaveMediaEngineText)
            End If
            mediaEngine = actStation.MediaEngine
        End If

        ' if you get here, all is well
        With mediaEngine
            ' These three query verbs need only the station, so they are answered before the
            ' parameter-count check. A command like "Count" with no parameters at all still
            ' succeeds against the application-level engine.
            Select Case cmdType
                Case PlayersCommandTypeEnum.Count
                    ___BRDebug.ExitMethod2(DebugMode.Commands, "success")
                    ' The player count is returned as the PerformResult value with an empty
                    ' message.
                    Return New PerformResult(PerformResult.ResultEnum.Successful, "", .MediaPlayers.NumberPlayers)
                Case PlayersCommandTypeEnum.GetNumberAvailable
                    ___BRDebug.ExitMethod2(DebugMode.Commands, "success")
                    ' Counts players whose state matches MediaPlayerState.StatusEnum.Empty; the
                    ' exact filtering rule lives in GetAvailablePlayerCount.
                    Return New PerformResult(PerformResult.ResultEnum.Successful, "", .MediaPlayers.GetAvailablePlayerCount(MediaPlayerState.StatusEnum.Empty))
                Case PlayersCommandTypeEnum.GetStatus
                    ___BRDebug.ExitMethod2(DebugMode.Commands, "success")
                    ' The LINQ query is deferred and is only enumerated when
                    ' JsonConvert.SerializeObject runs on the next line. The result is a JSON
                    ' array with one PlayerStatusResult per entry in Players.Values.
                    Dim results = From mediaPlayer In .MediaPlayers.Players.Values Select New PlayerStatusResult(mediaPlayer)
                    Return New PerformResult(PerformResult.ResultEnum.Successful, "", JsonConvert.SerializeObject(results))
                ' Any other verb falls through to the parameter check and the player-resolving
                ' Select below.
                Case Else
            End Select

            '- some commands require more than 1 parameter
            If (parametersArray Is Nothing) OrElse (parametersArray.Count < 1) Then
                ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, no parameters")
                Return New PerformResult(PerformResult.ResultEnum.NotOK, GeneralResources.NoParametersText)
            End If

            '- find the player
            Dim Player As MediaPlayerBase = Nothing
            ' itemMediaId and theItem are only set by the media-id group below; for every other
            ' verb they stay at zero and Nothing, so failure messages that format itemMediaId are
            ' meaningful only for media-id verbs.
            Dim itemMediaId As Integer = Nothing
            Dim theItem As MediaItem = Nothing

            ' This Select either resolves Player for a later action, or handles a self-contained
            ' verb and returns. Only the two player groups, and SetPreviewMode with an unmatched
            ' mode, reach the action Select afterwards.
            Select Case cmdType
                ' Player-index verbs expect station, player index and, for fades, further values.
                ' FadeOut needs a duration at index 2, and FadeTo needs a duration at index 2 and
                ' a volume at index 3.
                Case PlayersCommandTypeEnum.PlayCommand, PlayersCommandTypeEnum.Play, PlayersCommandTypeEnum.PlayPause, PlayersCommandTypeEnum.CompleteLoop,
                 PlayersCommandTypeEnum.Recue, PlayersCommandTypeEnum.Pause, PlayersCommandTypeEnum.Close, PlayersCommandTypeEnum.FadeOut, PlayersCommandTypeEnum.FadeTo
                    ' Count of one or less means only the station was given, so there is no player
                    ' index to read.
                    If parametersArray.Count <= 1 Then
                        ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, missing parameters")
                        Return New PerformResult(PerformResult.ResultEnum.NotOK, CommandResources.PlayerParametersRequiredStationidPlayerindexText)
                    End If
                    ' FadeOut reads its fade duration from index 2, so at least three elements are
                    ' required.
                    If cmdType = PlayersCommandTypeEnum.FadeOut AndAlso parametersArray.Count <= 2 Then
                        ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, missing parameters")
                        Return New PerformResult(PerformResult.ResultEnum.NotOK, CommandResources.PlayerParamsRequiredStationIdPlayerIndexFadeDurMsecVolPercText)
                    End If
                    ' FadeTo reads the volume from index 3, so at least four elements are
                    ' required; the duration and volume message is reused for both fade verbs.
                    If cmdType = PlayersCommandTypeEnum.FadeTo AndAlso parametersArray.Count <= 3 Then
                        ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, missing parameters")
                        Return New PerformResult(PerformResult.ResultEnum.NotOK, CommandResources.PlayerParamsRequiredStationIdPlayerIndexFadeDurMsecVolPercText)
                    End If

                    ' Val reads leading numeric text and yields zero for non-numeric input, so "2"
                    ' gives 2, "2abc" gives 2 and "abc" gives 0. Zero then fails the range check
                    ' below.
                    Dim playerIndex = Val(parametersArray(1))

                    ' The index must lie within 1 to NumberPlayers as judged by IsInRange. With
                    ' four players, "5" or "0" is reported as InvalidParam with the offending
                    ' value formatted into the message.
                    If Not IsInRange(playerIndex, 1, .MediaPlayers.NumberPlayers) Then
                        ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, invalid playerIndex:" & playerIndex.ToString)
                        Return New PerformResult(PerformResult.ResultEnum.InvalidParam, String.Format(CommandResources.PlayerInvalidPlayerIndexColonText, playerIndex))
                    End If

                    ' Players is indexed directly with the validated number; it is the same
                    ' collection whose Values are enumerated by GetStatus and CloseAll.
                    Player = .MediaPlayers.Players(playerIndex)

                    '- Just check for action if no mediaId in command
                    If Player.MediaId = 0 Then
                        ' A MediaId of zero is treated as an empty player. Close on an empty
                        ' player counts as success with a no-work message, so repeated closes are
                        ' harmless, while every other verb in this group fails with PlayerEmpty.
                        Select Case cmdType
                            Case PlayersCommandTypeEnum.Close
                                ___BRDebug.ExitMethod2(DebugMode.Commands, "success, already closed")
                                Return New PerformResult(PerformResult.ResultEnum.Successful, CommandResources.PlayerNoWorkToDoNotInPlayerText)

                            Case Else
                                ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, player empty:" & playerIndex.ToString)
                                Return New PerformResult(PerformResult.ResultEnum.Failed, CommandResources.PlayerEmptyText)

                        End Select
                    End If

                '- some commands require more than 2 parameters
                Case PlayersCommandTypeEnum.QuickPlay, PlayersCommandTypeEnum.PausePlay, PlayersCommandTypeEnum.QuickPause, PlayersCommandTypeEnum.CompletePlayerLoop,
                 PlayersCommandTypeEnum.QuickCue, PlayersCommandTypeEnum.PauseAtItem, PlayersCommandTypeEnum.CloseAtItem, PlayersCommandTypeEnum.FadeOutPlayer,
                 PlayersCommandTypeEnum.FadeToPlayer
                    If parametersArray.Count <= 2 Then
                        ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, missing parameters")
                        Return New PerformResult(PerformResult.ResultEnum.NotOK, CommandResources.ParametersRequiredStationIdPlayerIndexMediaIdText)
                    End If
                    ' FadeOutPlayer reads its duration from index 3, so four elements are needed.
                    If cmdType = PlayersCommandTypeEnum.FadeOutPlayer AndAlso parametersArray.Count <= 3 Then
                        ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, missing parameters")
                        Return New PerformResult(PerformResult.ResultEnum.NotOK, CommandResources.ParamsRequiredStationIdPlayerIndexMediaIdFadeDurMsecText)
                    End If
                    ' FadeToPlayer reads the volume from index 4, so five elements are needed.
                    If cmdType = PlayersCommandTypeEnum.FadeToPlayer AndAlso parametersArray.Count <= 4 Then
                        ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, missing parameters")
                        Return New PerformResult(PerformResult.ResultEnum.NotOK, CommandResources.ParamsRequiredStationIdPlayerIndexMediaIdFadeDurMsecVolPercText)
                    End If
                    ' The player index is optional here. Zero, negative or out-of-range values are
                    ' silently ignored and leave Player as Nothing, so the player is found by
                    ' media id instead. The player-index group rejects such values outright.
                    If Val(parametersArray(1)) > 0 Then
                        Dim availableId = Val(parametersArray(1))
                        If IsInRange(availableId, 1, .MediaPlayers.NumberPlayers) Then
                            Player = .MediaPlayers.Players(availableId)
                        End If
                    End If

                    ' A media id of zero, including non-numeric text that Val turns into 0, is
                    ' rejected because every later lookup in this group is keyed on it.
                    itemMediaId = Val(parametersArray(2))
                    If itemMediaId = 0 Then
                        ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, no mediaId specified")
                        Return New PerformResult(PerformResult.ResultEnum.Failed, MediaResources.NoMediaIdSpecifiedText)
                    End If

                    '- If player was closed (e.g. round removal from database) then search again
                    If Player Is Nothing Then
                        ' Without an explicit player, the first search looks for a non-empty
                        ' player already holding this media id, with 0 passed as the second
                        ' argument.
                        Player = .MediaPlayers.GetPlayerByMediaId(itemMediaId, 0, MediaPlayerState.StatusEnum.NotEmpty)
                    End If

                    '- if the mediaId specified is not in an active player
                    If Player Is Nothing Then
                        ' As a fallback, GetActualPlayerFromListPlayersByMediaId is tried with the
                        ' same id; if both searches miss, Player stays Nothing and later steps
                        ' decide what that means.
                        Player = .MediaPlayers.GetActualPlayerFromListPlayersByMediaId(itemMediaId, 0)
                    End If

                    '- find the item and action or return a NotFound result
                    If cmdType = PlayersCommandTypeEnum.CloseAtItem Then
                        ' CloseAtItem skips the database read entirely. If no player holds the
                        ' media id there is nothing to close, so it reports success with the
                        ' no-work message instead of failing.
                        If (Player Is Nothing) Then
                            ___BRDebug.ExitMethod2(DebugMode.Commands, "success, already closed")
                            Return New PerformResult(PerformResult.ResultEnum.Successful, CommandResources.PlayerNoWorkToDoNotInPlayerText)
                        End If

                    Else
                        ' Every other media-id verb needs the MediaItem itself, read from the
                        ' application's database with the second argument True. A missing item
                        ' fails the command with its id in the message.
                        theItem = My.MyWpfExtension.Application.MyriadDatabase.Media.ReadItem(itemMediaId, True)

                        If theItem Is Nothing Then
                            ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, mediaItem Not found:" & itemMediaId.ToString)
                            Return New PerformResult(PerformResult.ResultEnum.Failed, String.Format(CommandResources.MediaitemNotFoundColon0Text, itemMediaId))
                        End If

                        ' contentType starts as the item's own type. For list types (MediaList,
                        ' SmartList, RandomList, SequenceList) it is replaced with the type of the
                        ' item the list resolves to at the current UTC time, while theItem still
                        ' refers to the list and is what QuickPlay and QuickCue receive later.
                        Dim contentType = theItem.ContentType
                        Select Case contentType
                            Case MediaContentTypesEnum.MediaList, MediaContentTypesEnum.SmartList, MediaContentTypesEnum.RandomList, MediaContentTypesEnum.SequenceList
                                ' resolve a media list to the item to play
                                Dim result = MediaEngCoreShared.ResolveActualMediaToPlay(theItem, stationID, Nothing, DateTime.UtcNow, 0)
                                ' A list that resolves to nothing, such as an empty one, fails
                                ' here rather than reaching player selection.
                                If result.ItemToPlay Is Nothing Then
                                    ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, mediaItem was read as list, but could not resolve item to play:" & itemMediaId.ToString)
                                    Return New PerformResult(PerformResult.ResultEnum.Failed, String.Format(CommandResources.FailedMediaitemWasReadAsListCouldNotResolveItemToPlayColon0Text, itemMediaId))
                                End If
                                ' use the content type of the item to play
                                contentType = result.ItemToPlay.ContentType
                        End Select

                        '- need to check for a command (which can be a list too in the future)
                        If contentType = MediaContentTypesEnum.Command Then

                            ' Command-type media are run rather than loaded into a player.
                            ' QuickPause awaits PerformMediaItemCommandAsync and returns its
                            ' PerformResult unchanged. QuickPlay only starts
                            ' PerformMediaItemCommand and reports success as soon as it returns a
                            ' non-Nothing value, without waiting for the outcome.
                            If cmdType = PlayersCommandTypeEnum.QuickPause Then
                                ' just go and start the Executioner and wait for the outcome
                                Dim execResult = Await PerformMediaItemCommandAsync(theItem, CommandSourceEnum.User, itemMediaId).ConfigureAwait(False)
                                ___BRDebug.ExitMethod2(DebugMode.Commands, "result: " & execResult.ToString)
                                Return execResult

                            ElseIf cmdType = PlayersCommandTypeEnum.QuickPlay Then
                                ' just go and start the Executioner and exit with Success
                                If PerformMediaItemCommand(theItem, CommandSourceEnum.User, itemMediaId) Is Nothing Then
                                    ___BRDebug.ExitMethod2(DebugMode.Commands, "result: failed to start Executioner")
                                    Return New PerformResult(PerformResult.ResultEnum.Failed, CommandResources.PlayerCommandTypeMediaItemCouldNotBeStartedText)
                                End If

                                ___BRDebug.ExitMethod2(DebugMode.Commands, "result: Executioner started OK")
                                Return New PerformResult(PerformResult.ResultEnum.Successful)

                            Else    '- can't handle this
                                ' All other media-id verbs are rejected as InvalidParam for
                                ' command-type items, with the verb name formatted into the
                                ' message.
                                ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, command not supported for MediaItems that are Commands:" & cmdType.ToString)
                                Return New PerformResult(PerformResult.ResultEnum.InvalidParam, String.Format(CommandResources.PlayerInvalidCommandForCommandTypeMediaItemsColonText, cmdType))
                            End If
                        End If

                        '- find a player for this content type if none was found
                        If Player Is Nothing Then
                            ' When neither the index nor the media-id searches found a player, a
                            ' free one is requested for the resolved content type. For a list this
                            ' is the type of the item it resolved to, not the list's own type.
                            Player = .MediaPlayers.GetAvailablePlayer(contentType)

                            If Player Is Nothing Then
                                ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, no available Players")
                                Return New PerformResult(PerformResult.ResultEnum.Failed, CommandResources.PlayerNoAvailablePlayersText)
                            End If
                        End If
                    End If

                ' CloseAll needs only the station. The loop reuses the Player local as its
                ' iteration variable, and the method returns right after the loop.
                Case PlayersCommandTypeEnum.CloseAll
                    Dim mediaPlayers = .MediaPlayers
                    '- kill them all
                    For Each Player In mediaPlayers.Players.Values
                        ' Only players with content are closed, and each close is awaited before
                        ' the next starts. Individual close results are not checked, so the
                        ' command reports success even if some players failed to close.
                        If Player.State.HasContent Then
                            '- close it
                            Await Player.CloseAsync(PlayerEventArgs.ActionSourceEnum.User).ConfigureAwait(False)
                        End If
                    Next

                    ___BRDebug.ExitMethod2(DebugMode.Commands, "success")
                    Return New PerformResult(PerformResult.ResultEnum.Successful)

                ' SetVolume expects station, player index and volume percentage. A non-positive
                ' index leaves Player as Nothing, which is only reported after the volume has been
                ' parsed and range-checked.
                Case PlayersCommandTypeEnum.SetVolume
                    If parametersArray.Count <= 2 Then
                        ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, missing parameters")
                        Return New PerformResult(PerformResult.ResultEnum.NotOK, CommandResources.ParametersRequiredStationidPlayerindexVolumepercentageText)
                    End If

                    ' A positive index outside 1 to NumberPlayers fails immediately with
                    ' NoPlayerSpecified, the same message used for the missing-player case further
                    ' down.
                    If Val(parametersArray(1)) > 0 Then
                        Dim playerNumber = Val(parametersArray(1))

                        If Not IsInRange(playerNumber, 1, .MediaPlayers.NumberPlayers) Then
                            ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, no player specified")
                            Return New PerformResult(PerformResult.ResultEnum.Failed, CommandResources.NoPlayerSpecifiedText)
                        End If

                        Player = .MediaPlayers.Players(playerNumber)
                    End If

                    Dim volPercent As Single = 100
                    ' Single.TryParse uses the current culture, so a decimal separator such as
                    ' "75,5" or "75.5" is accepted only if it matches the culture. The initial 100
                    ' is overwritten whether or not parsing succeeds.
                    If Not Single.TryParse(parametersArray(2), volPercent) Then
                        ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, couldn't understand volumePercentage")
                        Return New PerformResult(PerformResult.ResultEnum.Failed, CommandResources.PlayerCouldNotUnderstandVolumePercentageText)
                    End If

                    ' The percentage must satisfy IsInRange(0, 100); for example "150" or "-1" is
                    ' rejected before any player is touched.
                    If Not IsInRange(volPercent, 0, 100) Then
                        ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, volumePercentage must be 0 to 100")
                        Return New PerformResult(PerformResult.ResultEnum.Failed, CommandResources.PlayerVolumepercentageMustBe0To100Text)
                    End If

                    If Player Is Nothing Then
                        ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, no player specified")
                        Return New PerformResult(PerformResult.ResultEnum.Failed, CommandResources.NoPlayerSpecifiedText)
                    End If

                    ' The volume is applied immediately with no fade; FadeTo and FadeToPlayer are
                    ' the verbs that fade.
                    Player.CurrentVolume = volPercent
                    ___BRDebug.ExitMethod2(DebugMode.Commands, "success")
                    Return New PerformResult(PerformResult.ResultEnum.Successful)

                ' SetPreviewMode expects station, player index and a mode name that is parsed
                ' case-insensitively into PlayerPreviewMode.
                Case PlayersCommandTypeEnum.SetPreviewMode
                    If parametersArray.Count <= 2 Then
                        ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, missing parameters")
                        Return New PerformResult(PerformResult.ResultEnum.NotOK, CommandResources.ParametersRequiredStationidPlayerindexPreviewmodeRequestForceClearText)
                    End If

                    ' An index of zero, or non-numeric text, skips player selection and leaves
                    ' Player as Nothing, which the check below reports as InvalidParam. A negative
                    ' index is reported as NoPlayerSpecified instead.
                    If Not Val(parametersArray(1)) = 0 Then
                        Dim playerNumber = Val(parametersArray(1))
                        If playerNumber <= 0 Then
                            ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, no player specified")
                            Return New PerformResult(PerformResult.ResultEnum.Failed, CommandResources.NoPlayerSpecifiedText)
                        End If

                        If Not IsInRange(playerNumber, 1, .MediaPlayers.NumberPlayers) Then
                            ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, invalid playerIndex:" & playerNumber.ToString)
                            Return New PerformResult(PerformResult.ResultEnum.InvalidParam, String.Format(CommandResources.PlayerInvalidPlayerIndexColonText, playerNumber))
                        Else
                            Player = .MediaPlayers.Players(playerNumber)
                        End If
                    End If

                    If Player Is Nothing Then
                        ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, invalid player")
                        Return New PerformResult(PerformResult.ResultEnum.InvalidParam, CommandResources.InvalidPlayerText)
                    End If

                    ' The TryParse result is ignored; the Null case below is what reports a mode
                    ' that could not be understood.
                    Dim previewMode As PlayerPreviewMode = Nothing

                    [Enum].TryParse(parametersArray(2), True, previewMode)
                    Select Case previewMode
                        Case PlayerPreviewMode.Null
                            ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, couldn't understand previewMode")
                            Return New PerformResult(PerformResult.ResultEnum.Failed, CommandResources.CouldNotParsePreviewModeText)

                        ' Disabled clears both the request flag and the active flag at once.
                        Case PlayerPreviewMode.Disabled
                            Player.RequestPreviewMode = False
                            Player.PreviewMode = False
                            ___BRDebug.ExitMethod2(DebugMode.Commands, "success")
                            Return New PerformResult(PerformResult.ResultEnum.Successful)

                        Case PlayerPreviewMode.Requested
                            ' Requested only records the request and normally leaves PreviewMode
                            ' to change later, so a client reading the mode right after this may
                            ' still see it inactive.
                            Player.RequestPreviewMode = True
                            '- get will return a successful return code as well as the current previewMode value
                            '-  which may (or may not) be active depending on the player's current status
                            If Player.State.Status = 0 And Not Player.PreviewMode Then
                                '- if the player is empty then just set PreviewMode now (don't wait for ModeChanged event
                                '   to set the True value)
                                Player.PreviewMode = True
                            End If

                            ___BRDebug.ExitMethod2(DebugMode.Commands, "success")
                            Return New PerformResult(PerformResult.ResultEnum.Successful)

                        Case PlayerPreviewMode.Active
                            ' Active forces both flags on immediately, regardless of the player's
                            ' status.
                            Player.RequestPreviewMode = True
                            Player.PreviewMode = True
                            ___BRDebug.ExitMethod2(DebugMode.Commands, "success")
                            Return New PerformResult(PerformResult.ResultEnum.Successful)

                        ' Any other parsed mode value leaves this Select without returning. It
                        ' then passes the player check and reaches the final Select, whose Case
                        ' Else reports an invalid verb.
                        Case Else
                    End Select

                ' SetDucked acts on the whole engine, so the player-index position holds the
                ' ducked flag and index 2 holds the ducked percentage.
                Case PlayersCommandTypeEnum.SetDucked
                    If parametersArray.Count <= 2 Then
                        ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, missing parameters")
                        Return New PerformResult(PerformResult.ResultEnum.NotOK, CommandResources.ParametersRequiredStationidIsduckedDuckedtopercentageText)
                    End If

                    Dim setDucked = False
                    ' The flag accepts numbers or words. "1" or "-1" gives True, "true" (Val 0) is
                    ' parsed by Boolean.TryParse as True, and "0" or unparseable text ends as
                    ' False because TryParse sets False when it fails.
                    If Not Val(parametersArray(1)) = 0 Then
                        setDucked = True
                    Else
                        Boolean.TryParse(parametersArray(1), setDucked)
                    End If

                    ' A percentage of zero or less, including non-numeric text, falls back to the
                    ' ducked volume from the database's player-volume settings. "0" therefore
                    ' means "use the configured default", not silence.
                    Dim duckedPercent = Val(parametersArray(2))
                    If duckedPercent <= 0 Then
                        duckedPercent = DirectCast(My.MyWpfExtension.Application.MyriadDatabase, MyriadDatabaseBase).DatabaseSettings.PlayerVolumes.GetDuckedVolumeAsPercent()
                    End If

                    ' The flag and percentage go to the engine in one call, so unducking still
                    ' passes a percentage.
                    .SetPlayersDucked(setDucked, duckedPercent)

                    ___BRDebug.ExitMethod2(DebugMode.Commands, "success")
                    Return New PerformResult(PerformResult.ResultEnum.Successful)

                ' MuteAll needs only a fade duration at index 1; the count check rejects an array
                ' holding just the station.
                Case PlayersCommandTypeEnum.MuteAll
                    If parametersArray.Count < 2 Then
                        ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, missing parameters")
                        Return New PerformResult(PerformResult.ResultEnum.NotOK, CommandResources.ParametersRequiredStationidFadedurationmsecText)
                    End If

                    ' Negative durations are clamped to zero, so "-500" gives an immediate mute
                    ' and "1500" gives a 1.5 second fade.
                    Dim fadeDurMsec = Max(Val(parametersArray(1)), 0)
                    '- fade out all the Players
                    For Each Player In .MediaPlayers.Players.Values
                        ' The task returned by MuteOutputAsync is not awaited, so every player's
                        ' fade starts at roughly the same time. Success is returned while the
                        ' fades may still be running, and failures are not observed here.
                        Player.MuteOutputAsync(TimeSpan.FromMilliseconds(fadeDurMsec))
                    Next

                    ___BRDebug.ExitMethod2(DebugMode.Commands, "success")
                    Return New PerformResult(PerformResult.ResultEnum.Successful)

                Case PlayersCommandTypeEnum.UnMuteAll
                    If parametersArray.Count < 2 Then
                        ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, missing parameters")
                        Return New PerformResult(PerformResult.ResultEnum.NotOK, CommandResources.ParametersRequiredStationidFadedurationmsecText)
                    End If

                    ' Same clamping as MuteAll: a negative duration becomes zero milliseconds.
                    Dim fadeDurMsec = Max(Val(parametersArray(1)), 0)
                    '- fade in all the Players
                    For Each Player In .MediaPlayers.Players.Values
                        ' As with MuteAll, the unmute tasks are started for all players and not
                        ' awaited before success is returned.
                        Player.UnMuteOutputAsync(TimeSpan.FromMilliseconds(fadeDurMsec))
                    Next

                    ___BRDebug.ExitMethod2(DebugMode.Commands, "success")
                    Return New PerformResult(PerformResult.ResultEnum.Successful)

                ' Verbs that need parameters but belong to no group land here, as does the zero
                ' value from a failed enum parse; the message includes the raw verb text.
                Case Else
                    ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, unknown Command verb:" & objectVerb)
                    Return New PerformResult(PerformResult.ResultEnum.NotRecognised, String.Format(CommandResources.UnknownCommandVerbColon0Text, objectVerb))

            End Select

            ' Guards the action Select below, since every branch there dereferences Player.
            If Player Is Nothing Then
                ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, invalid player")
                Return New PerformResult(PerformResult.ResultEnum.InvalidParam, CommandResources.InvalidPlayerText)
            End If

            ' Performs the action on the player resolved above. Each branch maps the player
            ' method's Boolean result to success or a verb-specific failure message.
            Select Case cmdType

                '- these commands need a player and will error if it is missing
                Case PlayersCommandTypeEnum.PlayCommand   ' plays without a mediaId
                    ' PlayCommand starts playback and returns as soon as PlayAsync reports its
                    ' result, without any extra wait.
                    Select Case Await Player.PlayAsync(PlayerEventArgs.ActionSourceEnum.User).ConfigureAwait(False)
                        Case True
                            ___BRDebug.ExitMethod2(DebugMode.Commands, "success")
                            Return New PerformResult(PerformResult.ResultEnum.Successful)
                        Case Else
                            ___BRDebug.ExitMethod2(DebugMode.Commands, "failed")
                            Return New PerformResult(PerformResult.ResultEnum.Failed,
                                                     CommandResources.PlayerFailedToPlayText)
                    End Select

                Case PlayersCommandTypeEnum.Play, PlayersCommandTypeEnum.PlayPause

                    ' The media id is captured before PlayAsync so the wait below uses the id of
                    ' the item that was loaded when play was requested.
                    itemMediaId = Player.MediaId

                    Select Case Await Player.PlayAsync(PlayerEventArgs.ActionSourceEnum.User).ConfigureAwait(False)
                        Case True
                            Dim waitForPlayerStartedTask = New CancellationTokenSource()
                            ' After a successful play, Play and PlayPause also await
                            ' WaitForPlayerAsync with the verb, player, captured id and a new
                            ' CancellationTokenSource before reporting success.
                            Await WaitForPlayerAsync(cmdType, Player, itemMediaId, waitForPlayerStartedTask)
                            ___BRDebug.ExitMethod2(DebugMode.Commands, "success")
                            Return New PerformResult(PerformResult.ResultEnum.Successful)
                        Case Else
                            ___BRDebug.ExitMethod2(DebugMode.Commands, "failed")
                            Return New PerformResult(PerformResult.ResultEnum.Failed,
                                                     String.Format(CommandResources.FailedToPlayDuringText, cmdType))
                    End Select

                Case PlayersCommandTypeEnum.Pause
                    Select Case Await Player.PauseAsync(PlayerEventArgs.ActionSourceEnum.User).ConfigureAwait(False)
                        Case True
                            ___BRDebug.ExitMethod2(DebugMode.Commands, "success")
                            Return New PerformResult(PerformResult.ResultEnum.Successful)
                        Case Else
                            ___BRDebug.ExitMethod2(DebugMode.Commands, "failed")
                            Return New PerformResult(PerformResult.ResultEnum.Failed,
                                                     CommandResources.PlayerFailedToPauseText)
                    End Select

                ' use with fadeOut to fade to a volume then pause
                Case PlayersCommandTypeEnum.FadeOut
                    ' FadeOut fades only a playing player. Any other state is handled by closing
                    ' the player and reporting success.
                    If Player.State.IsPlaying Then
                        Dim fadeDur As TimeSpan = TimeSpan.FromMilliseconds(Val(parametersArray(2)))
                        ' The fade starts from the current actual played time, lasts the duration
                        ' from index 2 in milliseconds, passes -1 as the volume argument and tags
                        ' the change as PauseFaded. For example "3000" gives a three-second fade.
                        Select Case Await Player.FadeAsync(Player.State.PlayedTimeActual, fadeDur, -1, MediaPlayerState.VolumeChangeReasonEnum.PauseFaded).ConfigureAwait(False)
                            Case True
                                ___BRDebug.ExitMethod2(DebugMode.Commands, "success")
                                Return New PerformResult(PerformResult.ResultEnum.Successful)
                            Case Else
                        End Select

                    Else
                        '- need to clear player
                        Await Player.CloseAsync(PlayerEventArgs.ActionSourceEnum.User).ConfigureAwait(False)
                        ___BRDebug.ExitMethod2(DebugMode.Commands, "success - Closed")
                        Return New PerformResult(PerformResult.ResultEnum.Successful)
                    End If

                    ' A fade that returned False falls out of the inner Select to this failure
                    ' result.
                    ___BRDebug.ExitMethod2(DebugMode.Commands, "failed")
                    Return New PerformResult(PerformResult.ResultEnum.Failed,
                                                     CommandResources.PlayerFailedToFadeoutText)

                ' FadeTo reads the duration from index 2 and the target percentage from index 3.
                ' For example "2000" and "50" fade to half volume over two seconds.
                Case PlayersCommandTypeEnum.FadeTo
                    Dim fadeDur As TimeSpan = TimeSpan.FromMilliseconds(Val(parametersArray(2)))

                    Dim volPercent As Single
                    ' A volume that fails to parse, or that IsInRange rejects for 0 to 100, fails
                    ' before the player is touched; OrElse skips the range check when parsing
                    ' already failed.
                    If Not Single.TryParse(parametersArray(3), volPercent) OrElse Not IsInRange(volPercent, 0, 100) Then
                        ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, volumePercentage must be 0 to 100")
                        Return New PerformResult(PerformResult.ResultEnum.Failed, CommandResources.PlayerVolumepercentageMustBe0To100Text)
                    End If

                    If Player.State.IsPlaying Then
                        Select Case Await Player.FadeToAsync(Player.State.PlayedTimeActual, fadeDur, volPercent, MediaPlayerState.VolumeChangeReasonEnum.User).ConfigureAwait(False)
                            Case True
                                ___BRDebug.ExitMethod2(DebugMode.Commands, "success")
                                Return New PerformResult(PerformResult.ResultEnum.Successful)

                            Case Else
                        End Select

                    Else
                        ' A player that is not playing gets the volume set directly, so the level
                        ' is already in place when playback later starts.
                        Player.CurrentVolume = volPercent

                        ___BRDebug.ExitMethod2(DebugMode.Commands, "success - set volume")
                        Return New PerformResult(PerformResult.ResultEnum.Successful)
                    End If

                    ___BRDebug.ExitMethod2(DebugMode.Commands, "failed")
                    Return New PerformResult(PerformResult.ResultEnum.Failed,
                                                     CommandResources.PlayerFailedToFadeToText)

                Case PlayersCommandTypeEnum.Recue
                    ' A ReCueAsync call that returns False falls out of the Select to the recue
                    ' failure result below.
                    Select Case Await Player.ReCueAsync(PlayerEventArgs.ActionSourceEnum.User).ConfigureAwait(False)
                        Case True
                            ___BRDebug.ExitMethod2(DebugMode.Commands, "success")
                            Return New PerformResult(PerformResult.ResultEnum.Successful)
                        Case Else
                    End Select

                    ___BRDebug.ExitMethod2(DebugMode.Commands, "failed")
                    Return New PerformResult(PerformResult.ResultEnum.Failed,
                                             CommandResources.PlayerFailedToRecueText)

                Case PlayersCommandTypeEnum.CompleteLoop
                    ' With an active loop on a playing player, CompleteActiveLoopAsync is called
                    ' with the loop's JumpToEnd value and the result says the loop was completed.
                    ' Otherwise the verb behaves like play/pause.
                    Dim playingLoop = Player.State.ActiveLoop
                    If Player.State.IsPlaying AndAlso (playingLoop IsNot Nothing) Then
                        Select Case Await Player.CompleteActiveLoopAsync(playingLoop.JumpToEnd).ConfigureAwait(False)
                            Case True
                                ___BRDebug.ExitMethod2(DebugMode.Commands, "success")
                                Return New PerformResult(PerformResult.ResultEnum.Successful, CommandResources.PlayerCompletedLoopText)
                            Case Else
                                '- something went wrong
                        End Select
                    Else
                        '- if no loop just do a PlayPause
                        Select Case Await Player.PlayPauseAsync(PlayerEventArgs.ActionSourceEnum.User).ConfigureAwait(False)
                            Case True
                                ___BRDebug.ExitMethod2(DebugMode.Commands, "success")
                                Return New PerformResult(PerformResult.ResultEnum.Successful)
                            Case Else
                                '- something went wrong
                        End Select
                    End If

                    ' Both the loop path and the play/pause path fall through to this one failure
                    ' message when their call returns False.
                    ___BRDebug.ExitMethod2(DebugMode.Commands, "failed")
                    Return New PerformResult(PerformResult.ResultEnum.Failed,
                                             CommandResources.PlayerFailedToPlayPauseText)

                Case PlayersCommandTypeEnum.Close
                    ' Close here always targets a loaded player, because an empty one was already
                    ' answered with the no-work success.
                    Select Case Await Player.CloseAsync(PlayerEventArgs.ActionSourceEnum.User).ConfigureAwait(False)
                        Case True
                            ___BRDebug.ExitMethod2(DebugMode.Commands, "success")
                            Return New PerformResult(PerformResult.ResultEnum.Successful)
                        Case Else
                    End Select

                    ___BRDebug.ExitMethod2(DebugMode.Commands, "failed")
                    Return New PerformResult(PerformResult.ResultEnum.Failed,
                                             CommandResources.PlayerFailedToCloseText)

                Case PlayersCommandTypeEnum.QuickPlay
                    ' QuickPlay loads theItem, which may be the list rather than its resolved
                    ' item, via the application's QuickPlayMediaItemAsync in Immediate mode from
                    ' an external client, with the resolved player's Reference. The call returns a
                    ' player id, where zero means failure.
                    Dim playerId = Await My.MyWpfExtension.Application.QuickPlayMediaItemAsync(Me, New QuickPlayParams(mediaEngine, theItem, QuickPlayMediaModeEnum.Immediate,
                                                                                                                       MediaEngCoreShared.PlayMediaSourceEnum.ExternalClient, Player.Reference,
                                                                                                                       PlayerOrderSettings.ItemTypesEnum.NotSet), True).ConfigureAwait(False)
                    If playerId <> 0 Then
                        ___BRDebug.ExitMethod2(DebugMode.Commands, "success")
                        Return New PerformResult(PerformResult.ResultEnum.Successful)
                    End If

                    ___BRDebug.ExitMethod2(DebugMode.Commands, "failed")
                    Return New PerformResult(PerformResult.ResultEnum.Failed,
                                             String.Format(CommandResources.PlayerFailedToPlayitemColonText, itemMediaId))

                Case PlayersCommandTypeEnum.PausePlay, PlayersCommandTypeEnum.QuickPause
                    ' PausePlay and QuickPause use the same quick-play call as QuickPlay. The
                    ' returned id must then be found in Players before WaitForPlayerAsync runs for
                    ' that player's current media id.
                    itemMediaId = theItem.MediaId

                    Dim nextPlayerId = Await My.MyWpfExtension.Application.QuickPlayMediaItemAsync(Me, New QuickPlayParams(mediaEngine, theItem, QuickPlayMediaModeEnum.Immediate,
                                                                                                                            MediaEngCoreShared.PlayMediaSourceEnum.ExternalClient, Player.Reference,
                                                                                                                            PlayerOrderSettings.ItemTypesEnum.NotSet),
                                                                                                   True).ConfigureAwait(False)
                    Select Case nextPlayerId
                        Case 0
                            ___BRDebug.ExitMethod2(DebugMode.Commands, "failed")
                            Return New PerformResult(PerformResult.ResultEnum.Failed, String.Format(CommandResources.FailedToPlayDuringText, cmdType))

                        Case Else
                            Dim aPlayer As MediaPlayerBase = Nothing
                            ' An id that is non-zero but missing from Players skips the wait and
                            ' still reports success.
                            If mediaEngine.MediaPlayers.Players.TryGetValue(nextPlayerId, aPlayer) Then
                                Dim playedMediaId = aPlayer.MediaId
                                Dim waitForPlayerStartedTask = New CancellationTokenSource()
                                Await WaitForPlayerAsync(cmdType, aPlayer, playedMediaId, waitForPlayerStartedTask)
                            End If

                    End Select

                    ___BRDebug.ExitMethod2(DebugMode.Commands, "success")
                    Return New PerformResult(PerformResult.ResultEnum.Successful)

                Case PlayersCommandTypeEnum.PauseAtItem
                    ' PauseAtItem pauses whichever player held or received the media id; a False
                    ' result falls out of the Select to a failure message naming that id.
                    Select Case Await Player.PauseAsync(PlayerEventArgs.ActionSourceEnum.User).ConfigureAwait(False)
                        Case True
                            ___BRDebug.ExitMethod2(DebugMode.Commands, "success")
                            Return New PerformResult(PerformResult.ResultEnum.Successful)
                        Case Else
                    End Select

                    ___BRDebug.ExitMethod2(DebugMode.Commands, "failed")
                    Return New PerformResult(PerformResult.ResultEnum.Failed,
                                             String.Format(CommandResources.PlayerFailedToPauseItemColonText, itemMediaId))

                ' note - this does not wait for a faded field - if it is waited for elsewhere then it finds it
                Case PlayersCommandTypeEnum.QuickCue
                    ' QuickCue mirrors QuickPlay but calls QuickCueMediaItemAsync, so the item is
                    ' cued in the player rather than started; zero again means failure.
                    Dim cuedPlayerId = Await My.MyWpfExtension.Application.QuickCueMediaItemAsync(Me, New QuickPlayParams(mediaEngine, theItem, QuickPlayMediaModeEnum.Immediate,
                                                                                                                           MediaEngCoreShared.PlayMediaSourceEnum.ExternalClient, Player.Reference,
                                                                                                                           PlayerOrderSettings.ItemTypesEnum.NotSet), True).ConfigureAwait(False)
                    If cuedPlayerId <> 0 Then
                        ___BRDebug.ExitMethod2(DebugMode.Commands, "success")
                        Return New PerformResult(PerformResult.ResultEnum.Successful)
                    End If

                    ___BRDebug.ExitMethod2(DebugMode.Commands, "failed")
                    Return New PerformResult(PerformResult.ResultEnum.Failed,
                                             String.Format(CommandResources.PlayerFailedToCueItemColonText, itemMediaId))

                ' use to end a player currently on a loop - games faded into the end part
                Case PlayersCommandTypeEnum.CompletePlayerLoop
                    ' Same loop-or-play/pause logic as CompleteLoop, but on a player found by
                    ' media id; the failure message includes that id.
                    Dim playingLoop = Player.State.ActiveLoop
                    If Player.State.IsPlaying AndAlso (playingLoop IsNot Nothing) Then
                        Select Case Await Player.CompleteActiveLoopAsync(playingLoop.JumpToEnd).ConfigureAwait(False)
                            Case True
                                ___BRDebug.ExitMethod2(DebugMode.Commands, "success")
                                Return New PerformResult(PerformResult.ResultEnum.Successful, CommandResources.PlayerCompletedLoopText)
                            Case Else
                                '- something went wrong
                        End Select
                    Else
                        '- if no loop just do a PlayPause
                        Select Case Await Player.PlayPauseAsync(PlayerEventArgs.ActionSourceEnum.User).ConfigureAwait(False)
                            Case True
                                ___BRDebug.ExitMethod2(DebugMode.Commands, "success")
                                Return New PerformResult(PerformResult.ResultEnum.Successful)
                            Case Else
                                '- something went wrong
                        End Select
                    End If

                    ___BRDebug.ExitMethod2(DebugMode.Commands, "failed")
                    Return New PerformResult(PerformResult.ResultEnum.Failed,
                                             String.Format(CommandResources.PlayerFailedToPlayPauseItemColonText, itemMediaId))

                Case PlayersCommandTypeEnum.FadeOutPlayer
                    ' FadeOutPlayer behaves like FadeOut, except the duration comes from index 3
                    ' because index 2 holds the media id. A player that is not playing is closed
                    ' instead.
                    If Player.State.IsPlaying Then
                        Dim fadeDur As TimeSpan = TimeSpan.FromMilliseconds(Val(parametersArray(3)))
                        Select Case Await Player.FadeAsync(Player.State.PlayedTimeActual, fadeDur, -1, MediaPlayerState.VolumeChangeReasonEnum.PauseFaded).ConfigureAwait(False)
                            Case True
                                ___BRDebug.ExitMethod2(DebugMode.Commands, "success")
                                Return New PerformResult(PerformResult.ResultEnum.Successful)
                            Case Else
                        End Select

                    Else
                        '- need to clear player
                        Await Player.CloseAsync(PlayerEventArgs.ActionSourceEnum.User).ConfigureAwait(False)
                        ___BRDebug.ExitMethod2(DebugMode.Commands, "success - closed")
                        Return New PerformResult(PerformResult.ResultEnum.Successful)
                    End If

                    ___BRDebug.ExitMethod2(DebugMode.Commands, "failed")
                    Return New PerformResult(PerformResult.ResultEnum.Failed,
                                                     String.Format(CommandResources.PlayerFailedToFadeOutItemColonText, itemMediaId))

                Case PlayersCommandTypeEnum.FadeToPlayer
                    ' FadeToPlayer mirrors FadeTo with everything shifted by one, so the duration
                    ' is at index 3 and the volume at index 4.
                    Dim fadeDur As TimeSpan = TimeSpan.FromMilliseconds(Val(parametersArray(3)))

                    Dim volPercent As Single
                    If Not Single.TryParse(parametersArray(4), volPercent) OrElse Not IsInRange(volPercent, 0, 100) Then
                        ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, volumePercentage must be 0 to 100")
                        Return New PerformResult(PerformResult.ResultEnum.Failed, CommandResources.PlayerVolumepercentageMustBe0To100Text)
                    End If

                    If Player.State.IsPlaying Then
                        Select Case Await Player.FadeToAsync(Player.State.PlayedTimeActual, fadeDur, volPercent, MediaPlayerState.VolumeChangeReasonEnum.User).ConfigureAwait(False)
                            Case True
                                ___BRDebug.ExitMethod2(DebugMode.Commands, "success")
                                Return New PerformResult(PerformResult.ResultEnum.Successful)

                            Case Else
                        End Select

                    Else
                        ' As in FadeTo, a player that is not playing takes the new volume at once
                        ' with no fade.
                        Player.CurrentVolume = volPercent

                        ___BRDebug.ExitMethod2(DebugMode.Commands, "success - set volume")
                        Return New PerformResult(PerformResult.ResultEnum.Successful)
                    End If

                    ___BRDebug.ExitMethod2(DebugMode.Commands, "failed")
                    Return New PerformResult(PerformResult.ResultEnum.Failed,
                                                     String.Format(CommandResources.PlayerFailedToFadetoitemColonText, itemMediaId))

                Case PlayersCommandTypeEnum.CloseAtItem
                    ' CloseAtItem reaches here only when a player holding the media id was found,
                    ' because the not-found case already returned success.
                    Select Case Await Player.CloseAsync(PlayerEventArgs.ActionSourceEnum.User).ConfigureAwait(False)
                        Case True
                            ___BRDebug.ExitMethod2(DebugMode.Commands, "success")
                            Return New PerformResult(PerformResult.ResultEnum.Successful)
                        Case Else
                    End Select

                    ___BRDebug.ExitMethod2(DebugMode.Commands, "failed")
                    Return New PerformResult(PerformResult.ResultEnum.Failed,
                                             String.Format(CommandResources.PlayerFailedToCloseItemColonText, itemMediaId))

                ' Reached by verbs that resolved a player but have no action here, including
                ' SetPreviewMode with an unmatched mode; the invalid-verb message carries the
                ' original verb text.
                Case Else
                    ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, unknown command")
                    Return New PerformResult(PerformResult.ResultEnum.NotRecognised, String.Format(CommandResources.InvalidVerbColonText, objectVerb))

            End Select
        End With

    End Function
#End Region

End Class

End Namespace
