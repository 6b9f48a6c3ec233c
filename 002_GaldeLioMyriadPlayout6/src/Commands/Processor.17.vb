' Handles text commands aimed at a station's QAE. The verb picks the operation, and the parameter
' array carries the station ID first and the operation's arguments after it. HandleQaeCommandAsync
' resolves the station, checks that it has a Qae, parses the verb into QaeCommandTypeEnum and
' dispatches through a Select Case, where each branch checks its own parameters before calling
' into the Qae. Each outcome comes back as a PerformResult: a True result from the Qae maps to
' Success, False maps to NoError, and rejected input gets a specific result code with a localised
' message.
Imports GaldeLio.Common6.Logging
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Commands.PerformResult
Imports GaldeLio.MyriadPlayoutCore6.Commands.ProcessorBase
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.Localisation
Imports GaldeLio.MyriadPlayoutCore6.QnxtAudioEngine
Imports Newtonsoft.Json
Imports GaldeLio.Common6
Imports GaldeLio.MyriadPlayoutCore6.RecorderRecorder
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.Commands
Imports GaldeLio.MyriadMediaEngineCore6

Namespace Commands

  Partial Public Class Processor
    Inherits ProcessorBase

    Public Overrides Async Function HandleQaeCommandAsync(objectVerb As String, parametersArray() As String) As Task(Of PerformResult)
      BRDebug.EnterMethod()
      If String.IsNullOrWhiteSpace(objectVerb) Then
        BRDebug.ExitMethod("failed, no Verb")
        Return New PerformResult(ResultEnum.NoVerb, My.Resources.CommandResources.NoVerbText)
      End If

      ' The first parameter is always taken as the station ID, with an empty string when there are
      ' no parameters. This lookup runs before the QAE is touched, so an unknown or closed station
      ' is reported ahead of any verb-specific problem.
      Dim activeStation = GetActiveStation(If(parametersArray.Count = 0, "", parametersArray(0)))
      If activeStation Is Nothing Then
        BRDebug.ExitMethod("failed, no station ID or station not open")
        Return New PerformResult(ResultEnum.InvalidStationId, My.Resources.CommandResources.StationIdNotValidOrStationNotOpenText)
      End If
      ' A station without a Qae is not treated as an error code: it returns NoError with an
      ' explanatory message.
      If activeStation.Qae Is Nothing Then
        BRDebug.ExitMethod("failed, no Qae")
        Return New PerformResult(ResultEnum.NoError, My.Resources.CommandResources.NoQaeAvailableText)
      End If

      ' The result of TryParse is ignored. On failure TryParse sets qaeCommand to the enum's zero
      ' value, so an unrecognised verb reaches whichever case has that value, or Case Else if none
      ' does. Parsing ignores case and also accepts numeric strings.
      Dim qaeCommand As QaeCommandTypeEnum = Nothing
      [Enum].TryParse(objectVerb, True, qaeCommand)
      Dim qae = activeStation.Qae

      ' The station ID already occupies slot 0, so at least one element is required here. Later
      ' branches count their own arguments from index 1.
      If parametersArray Is Nothing OrElse parametersArray.Count < 1 Then
        BRDebug.ExitMethod("failed, no parameters")
        Return New PerformResult(ResultEnum.NoParameters, My.Resources.GeneralResources.NoParametersText)
      End If

      Select Case qaeCommand
        Case QaeCommandTypeEnum.ChangeMode
          Dim newMode As DbCoreShared.QaeModeEnum = Nothing
          ' ChangeMode needs the new mode at index 1. A missing mode and an unparsable mode both
          ' produce the same message, which lists the valid modes.
          If parametersArray.Count < 2 Then
            BRDebug.ExitMethod("failed, not enough params")
            Return New PerformResult(ResultEnum.InvalidParameters, String.Format(My.Resources.CommandResources.QaeInvalidQaeModeValidValuesAreColonText, GetValidQaeModesString()))
          End If
          If [Enum].TryParse(parametersArray(1), True, newMode) = False Then
            BRDebug.ExitMethod("failed, invalid mode: " & parametersArray(1))
            Return New PerformResult(ResultEnum.InvalidParameters, String.Format(My.Resources.CommandResources.QaeInvalidQaeModeValidValuesAreColonText, GetValidQaeModesString()))
          End If

          Dim startSequence As LogItemSequence
          ' The new mode starts from the sequence currently playing when the QAE is running,
          ' otherwise from the last highlighted log item.
          If qae.QaeState.IsRunning Then
            startSequence = qae.QaeState.MainItemSequence
          Else
            startSequence = activeStation.Qae.LastHighlightedLogItemSequence
          End If

          ' Marking the reason as Command, with SilentMode on and without forcing on-air control,
          ' keeps a remote mode change from taking control away from another controller.
          Dim changeModeParams As New IQae.ChangeModeParams With {
            .StartSequence = startSequence,
            .NewMode = newMode,
            .Reason = IQae.ChangeModeReasonEnum.Command,
            .ForceTakeOnAirControl = False,
            .SilentMode = True
          }
          ' Any third argument turns off the start-after-current prompt, whatever its value. Only
          ' text that Boolean.TryParse reads as true, such as "True" or "true", also anchors the
          ' start to a playing item.
          If parametersArray.Length >= 3 Then
            changeModeParams.PromptStartAfterCurrent = False
            Dim startAfterCurrent As Boolean = False
            Boolean.TryParse(parametersArray(2), startAfterCurrent)
            If startAfterCurrent Then
              ' This picks the playing or starting player with the most time left before its
              ' extro, skipping MediaId -99. For example, with players at 12 s and 40 s remaining,
              ' the 40 s player is chosen. If none qualifies, no anchor is set.
              Dim currentPlayer = (From p In qae.MediaEngine.MediaPlayers.Players.Values
                                   Where (p.State.Status = MediaPlayerState.StatusEnum.Playing OrElse p.State.Status = MediaPlayerState.StatusEnum.Starting) AndAlso Not p.MediaId = -99
                                   Order By p.State.RemainingTimeToExtro Descending
                                   Select p).FirstOrDefault
              If currentPlayer IsNot Nothing Then
                changeModeParams.StartAfterItemInPlayer = currentPlayer.Reference
              End If
            End If
          End If

          Dim changeModeResult = Await qae.ChangeModeAsync(changeModeParams)
          BRDebug.ExitMethod("result: " & changeModeResult.ToString)
          ' The Qae's Boolean maps to Success for True and NoError for False, the same mapping
          ' every later branch uses.
          Return New PerformResult(If(changeModeResult, ResultEnum.Success, ResultEnum.NoError))

        Case QaeCommandTypeEnum.Toggle
          ' toggleResult is never changed, so Toggle reports Success whenever ToggleModeAsync
          ' completes without throwing.
          Dim toggleResult As Boolean = True
#Disable Warning IDE0059 ' Unnecessary assignment of a value
          Await qae.ToggleModeAsync().ConfigureAwait(False)
#Enable Warning IDE0059 ' Unnecessary assignment of a value
          BRDebug.ExitMethod("result: " & toggleResult.ToString)
          Return New PerformResult(If(toggleResult, ResultEnum.Success, ResultEnum.NoError))

        Case QaeCommandTypeEnum.Go
          Dim goResult = Await qae.GoPressedAsync(QaeGoReasonEnum.Command).ConfigureAwait(False)
          BRDebug.ExitMethod("result: " & goResult.ToString)
          Return New PerformResult(If(goResult, ResultEnum.Success, ResultEnum.NoError))

        Case QaeCommandTypeEnum.Stop
          ' Stop is rejected with InvalidParameters unless the QAE is running.
          If Not qae.QaeState.IsRunning Then
            BRDebug.ExitMethod("QAE is not running")
            Return New PerformResult(ResultEnum.InvalidParameters, My.Resources.CommandResources.QaeNotRunningText)
          End If

          ' As with Toggle, the reported result is the constant True and does not depend on the
          ' awaited call.
          Dim cancelResult = True
#Disable Warning IDE0059 ' Unnecessary assignment of a value
          Await qae.CheckEnoughMediaItemsFullyCuedAsync(True).ConfigureAwait(False)
#Enable Warning IDE0059 ' Unnecessary assignment of a value
          BRDebug.ExitMethod("result: " & cancelResult.ToString)
          Return New PerformResult(If(cancelResult, ResultEnum.Success, ResultEnum.NoError))

        Case QaeCommandTypeEnum.ChangeChain
          ' ChangeChain expects the station ID, a 1-based item index and a chain type name, in
          ' that order.
          If parametersArray Is Nothing OrElse parametersArray.Count < 3 Then
            BRDebug.ExitMethod("failed, not enough params")
            Return New PerformResult(ResultEnum.InvalidParameters, My.Resources.CommandResources.ParametersRequiredStationidItemindexEndingText)
          End If

          Dim chain As LogItemChainTypeEnum = LogItemChainTypeEnum.Undefined
          ' The chain name is checked before the item list, so a bad chain name is reported even
          ' when the QAE is empty.
          If [Enum].TryParse(parametersArray(2), True, chain) = False Then
            BRDebug.ExitMethod("failed, invalid chain: " & parametersArray(2))
            Return New PerformResult(ResultEnum.InvalidParameters, String.Format(My.Resources.CommandResources.QaeInvalidChainValidValuesAreColonText, GetValidLogItemChainTypesString()))
          End If

          If qae.ActiveItems.ItemsCount <= 0 Then
            BRDebug.ExitMethod("failed, nothing currently in qae")
            Return New PerformResult(ResultEnum.NoError, My.Resources.CommandResources.QaeCurrentlyEmptyText)
          End If

          ' Val reads the leading number and returns 0 for non-numeric text. The index is
          ' converted from 1-based to 0-based: "3" becomes 2, and "abc" becomes -1, which the
          ' range check then rejects.
          Dim itemIndex As Integer = Val(parametersArray(1)) - 1
          ' The bounds passed are 0 and ItemsCount - 1. The message reports the valid user-facing
          ' range as 1 to ItemsCount.
          If Not IsInRange(itemIndex, 0, qae.ActiveItems.ItemsCount - 1) Then
            BRDebug.ExitMethod("failed, not a valid itemIndex")
            Return New PerformResult(ResultEnum.NoError, String.Format(My.Resources.CommandResources.ItemIndexNotValidCurrentValidValues1To0Text, qae.ActiveItems.ItemsCount))
          End If

          Dim item = qae.ActiveItems.QaeItems(itemIndex)
          ' Only items backed by a log item with a non-zero reference and an existing chain type
          ' can be changed.
          If item.LogItem Is Nothing OrElse item.LogItem.Reference = 0 OrElse item.HasChainType = False Then
            BRDebug.ExitMethod("failed, not an item that can have the chain type changed")
            Return New PerformResult(ResultEnum.NoError, My.Resources.CommandResources.QaeItemChainTypeCannotBeChangedText)
          End If

          Dim changeChainTypeResult = Await qae.ChangeItemChainTypeAsync(item, chain).ConfigureAwait(False)
          BRDebug.ExitMethod("result: " & changeChainTypeResult.ToString)
          Return New PerformResult(If(changeChainTypeResult, ResultEnum.Success, ResultEnum.NoError))

        Case QaeCommandTypeEnum.ToggleChain
          ' ToggleChain needs only the station ID and the item index, because the Qae decides the
          ' new chain type.
          If parametersArray Is Nothing OrElse parametersArray.Count < 2 Then
            BRDebug.ExitMethod("failed, not enough params")
            Return New PerformResult(ResultEnum.InvalidParameters, My.Resources.CommandResources.ParametersRequiredStationidItemindexText)
          End If

          If qae.ActiveItems.ItemsCount <= 0 Then
            BRDebug.ExitMethod("failed, nothing currently in qae")
            Return New PerformResult(ResultEnum.NoError, My.Resources.CommandResources.QaeCurrentlyEmptyText)
          End If

          ' Same 1-based to 0-based conversion as ChangeChain: "1" selects the first active item.
          Dim itemIndex As Integer = Val(parametersArray(1)) - 1
          If Not IsInRange(itemIndex, 0, qae.ActiveItems.ItemsCount - 1) Then
            BRDebug.ExitMethod("failed, not a valid itemIndex")
            Return New PerformResult(ResultEnum.NoError, String.Format(My.Resources.CommandResources.ItemIndexNotValidCurrentValidValues1To0Text, qae.ActiveItems.ItemsCount))
          End If

          Dim item = qae.ActiveItems.QaeItems(itemIndex)
          ' Toggling has the same eligibility rule as changing a chain type.
          If item.LogItem Is Nothing OrElse item.LogItem.Reference = 0 OrElse item.HasChainType = False Then
            BRDebug.ExitMethod("failed, not an item that can have the chain type toggled")
            Return New PerformResult(ResultEnum.NoError, My.Resources.CommandResources.ItemChainTypeCannotBeToggledText)
          End If

          Dim toggleChainTypeResult = Await qae.ToggleItemChainTypeAsync(item).ConfigureAwait(False)
          BRDebug.ExitMethod("result: " & toggleChainTypeResult.ToString)
          Return New PerformResult(If(toggleChainTypeResult, ResultEnum.Success, ResultEnum.NoError))

        Case QaeCommandTypeEnum.Dump
          ' Dump requires the station ID and item index, with an optional dump type at index 2.
          If parametersArray Is Nothing OrElse parametersArray.Count < 2 Then
            BRDebug.ExitMethod("failed, not enough params")
            Return New PerformResult(ResultEnum.InvalidParameters, My.Resources.CommandResources.ParametersRequiredStationidItemindexText)
          End If

          If qae.ActiveItems.ItemsCount <= 0 Then
            BRDebug.ExitMethod("failed, nothing currently in qae")
            Return New PerformResult(ResultEnum.NoError, My.Resources.CommandResources.QaeCurrentlyEmptyText)
          End If

          Dim itemIndex As Integer = Val(parametersArray(1)) - 1
          If Not IsInRange(itemIndex, 0, qae.ActiveItems.ItemsCount - 1) Then
            BRDebug.ExitMethod("failed, not a valid itemIndex")
            Return New PerformResult(ResultEnum.NoError, String.Format(My.Resources.CommandResources.ItemIndexNotValidCurrentValidValues1To0Text, qae.ActiveItems.ItemsCount))
          End If

          ' Unlike the chain commands, dumping does not require the item to have a chain type,
          ' only a log item with a non-zero reference.
          Dim item = qae.ActiveItems.QaeItems(itemIndex)
          If item.LogItem Is Nothing OrElse item.LogItem.Reference = 0 Then
            BRDebug.ExitMethod("failed, not a dumpable item")
            Return New PerformResult(ResultEnum.NoError, My.Resources.CommandResources.QaeItemNotDumpableText)
          End If

          Dim dumpType As QaeBase.DumpTypeEnum = QaeBase.DumpTypeEnum.Normal
          ' If the third argument does not parse, TryParse resets dumpType to the enum's zero
          ' value rather than leaving it at Normal.
          If parametersArray.Count >= 3 Then
            [Enum].TryParse(parametersArray(2), True, dumpType)
          End If

          ' DumpItemAsync receives the 0-based index, not the QaeItem that was fetched above for
          ' validation.
          Dim dumpItemResult = Await qae.DumpItemAsync(itemIndex, dumpType, True).ConfigureAwait(False)
          BRDebug.ExitMethod("result: " & dumpItemResult.ToString)
          Return New PerformResult(If(dumpItemResult, ResultEnum.Success, ResultEnum.NoError))

        Case QaeCommandTypeEnum.KeepTime
          If parametersArray Is Nothing OrElse parametersArray.Count < 2 Then
            BRDebug.ExitMethod("failed, not enough params")
            Return New PerformResult(ResultEnum.InvalidParameters, My.Resources.CommandResources.ParametersRequiredStationidFadedurationText)
          End If

          ' The fade duration is given in seconds. "2.5" becomes a 2.5 second fade, while zero,
          ' negative or non-numeric input such as "abc" (which Val reads as 0) is rejected.
          Dim fadeDuration As Double = Val(parametersArray(1))
          If fadeDuration <= 0 Then
            BRDebug.ExitMethod("failed, not a valid fadeDuration")
            Return New PerformResult(ResultEnum.NoError, My.Resources.CommandResources.QaeNotValidFadeDurationMustBeGreaterThanZeroText)
          End If

          ' FadeAllCompletingItems is called synchronously and nothing is checked afterwards, so
          ' KeepTime reports Success once the call returns.
          Dim inKeepTimeResult = True
          qae.FadeAllCompletingItems(TimeSpan.FromSeconds(fadeDuration))
          BRDebug.ExitMethod("result: " & inKeepTimeResult.ToString)
          Return New PerformResult(If(inKeepTimeResult, ResultEnum.Success, ResultEnum.NoError))

        Case QaeCommandTypeEnum.KillAll
          If parametersArray Is Nothing OrElse parametersArray.Count < 1 Then
            BRDebug.ExitMethod("failed, not enough params")
            Return New PerformResult(ResultEnum.InvalidParameters, My.Resources.CommandResources.ParametersRequiredStationIdText)
          End If

          ' CloseAllCompletingItems is likewise synchronous, so KillAll always reports Success if
          ' it does not throw.
          Dim killAllResult = True
          qae.CloseAllCompletingItems()
          BRDebug.ExitMethod("result: " & killAllResult.ToString)
          Return New PerformResult(If(killAllResult, ResultEnum.Success, ResultEnum.NoError))

        Case QaeCommandTypeEnum.Status
          ' Status returns its payload as JSON in the third PerformResult argument, holding the
          ' station ID and the current mode.
          Dim qaeStatusResult As New QaeStatusResult(activeStation.StationInfo.StationId) With {.Mode = qae.QaeState.Mode}
          BRDebug.ExitMethod("success")
          Return New PerformResult(ResultEnum.Success, "", JsonConvert.SerializeObject(qaeStatusResult))

        Case QaeCommandTypeEnum.GetMode
          BRDebug.ExitMethod("success")
          ' GetMode hands back the raw mode value instead of serialising it.
          Return New PerformResult(ResultEnum.Success, "", qae.QaeState.Mode)

        Case QaeCommandTypeEnum.RequestSmartTransfer
          ' A smart transfer needs the destination location ID at index 1.
          If parametersArray Is Nothing OrElse parametersArray.Count < 2 Then
            BRDebug.ExitMethod("failed, not enough params")
            Return New PerformResult(ResultEnum.InvalidParameters, My.Resources.CommandResources.ParametersRequiredStationidDestinationlocationidText)
          End If

          ' Val yields 0 for non-numeric text. That ID is still passed to the database lookup and
          ' is rejected only if no location is found for it.
          Dim destinationLocationId As Double = Val(parametersArray(1))
          ' The transfer is allowed only while log playback is running and this QAE holds on-air
          ' control, and both checks come before the database is read.
          If Not qae.QaeState.IsRunning Then
            BRDebug.ExitMethod("failed, Log Playback is not running")
            Return New PerformResult(ResultEnum.NoError, My.Resources.CommandResources.QaeLogPlaybackNotRunningText)
          End If

          If Not qae.OnAirControl.IsController Then
            BRDebug.ExitMethod("failed, Does not have OnAir Control")
            Return New PerformResult(ResultEnum.NoError, My.Resources.CommandResources.QaeDoesNotHaveOnAirControlText)
          End If

          ' The second argument to ReadLocationInfoAsync is passed as True.
          Dim destinationLocationInfo = Await My.Application.MyriadDatabase.ReadLocationInfoAsync(destinationLocationId, True)
          If destinationLocationInfo Is Nothing Then
            BRDebug.ExitMethod("failed, Destination Location not found")
            Return New PerformResult(ResultEnum.SpecifiedLocationNotFound, My.Resources.CommandResources.QaeDestinationLocationNotFoundText)
          End If

          ' A location that exists but lacks the smart transfer mode returns the same
          ' SpecifiedLocationNotFound code as a missing location, with a different message.
          If destinationLocationInfo.HasQaeSmartTransferMode = False Then
            BRDebug.ExitMethod("failed, Destination Location is not configured for Smart Transfer")
            Return New PerformResult(ResultEnum.SpecifiedLocationNotFound, My.Resources.CommandResources.QaeDestinationLocationNotConfiguredForSmartTransferText)
          End If

          Dim result = Await qae.RequestSmartTransferToLocationAsync(destinationLocationInfo, True)
          Return New PerformResult(If(result, ResultEnum.Success, ResultEnum.NoError))

        Case QaeCommandTypeEnum.CancelSmartTransfer
          ' Cancelling needs no arguments beyond the station ID that was already resolved.
          Dim result = Await qae.CancelSmartTransferAsync()
          Return New PerformResult(If(result, ResultEnum.Success, ResultEnum.NoError))

        Case Else
          ' Reached for verbs that parse to a value with no case of its own. The verb text is
          ' echoed back in the message.
          BRDebug.ExitMethod("failed, unknown command")
          Return New PerformResult(ResultEnum.NoSuchMethod, String.Format(My.Resources.CommandResources.InvalidVerbColonText, objectVerb))
      End Select
    End Function

  End Class

End Namespace
