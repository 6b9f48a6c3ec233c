Imports GaldeLio.MyriadPlayoutCore6.Commands
Imports GaldeLio.MyriadPlayout6.My.Resources

Namespace Commands
Partial Public Class Processor
    Inherits ProcessorBase


    ''' <summary>
    ''' Resolves the segment editor window that belongs to a station and runs one verb against it on
    ''' the UI thread; the first parameter is always the station designator and any further
    ''' parameters belong to the verb.
    ''' </summary>
    Public Overrides Function HandleSegEditViewCommand(objectVerb As String, parametersArray() As String) As PerformResult
        DebugWriteMethod()

        If String.IsNullOrWhiteSpace(objectVerb) Then
            DebugWriteExit("failed, no Verb")
            Return New PerformResult(PerformResult.ResultEnum.NoVerb, CommandResources.NoVerbText)
        End If

        'specific commands:
        Dim commandType As SegEditViewCommandTypeEnum = Nothing
        ' "StartNewVoiceLink" is rewritten to "StartNewVoiceTrack" before parsing, so both verbs
        ' reach the same Case below.
        If String.Equals(objectVerb, "StartNewVoiceLink", StringComparison.InvariantCultureIgnoreCase) Then
            objectVerb = "StartNewVoiceTrack"
        End If
        ' The TryParse result is ignored; when the verb does not parse, commandType keeps its zero
        ' value, and the Select below treats it like any other value of that number.
        [Enum].TryParse(objectVerb, True, commandType)
        ' Every verb needs at least the station designator, so an empty or missing array is
        ' rejected before any window lookup.
        If parametersArray Is Nothing OrElse parametersArray.Count < 1 Then
            DebugWriteExit("failed, no parameters")
            Return New PerformResult(PerformResult.ResultEnum.NoParameters, My.Resources.GeneralResources.NoParametersText)
        End If

        ' When GetActiveStation returns Nothing, the caller gets the invalid-or-not-open station
        ' result and nothing is sent to the UI thread.
        Dim stationId As String = GetActiveStation(If(parametersArray.Count = 0, "", parametersArray(0)))
        If stationId Is Nothing Then
            DebugWriteExit("failed, no station ID or station not open")
            Return New PerformResult(PerformResult.ResultEnum.ActionValueNotValid, CommandResources.StationIdNotValidOrStationNotOpenText)
        End If

        'the specific commands:
        Dim resultValue As PerformResult = My.Application.Dispatcher.Invoke(
            Function()
                'get player for this stationID:
                Dim segmentEditView As Views.SegmentEditView = Nothing
                ' The editor is found through the main window's tag registry: the object tagged
                ' with the station ID is used only if it really is a SegmentEditView; any other
                ' tagged type, or no tag, counts as not open.
                Dim taggable As ITaggable = TryCast(Application.Current.MainWindow, ITaggable)
                If taggable IsNot Nothing Then
                    Dim tagged = taggable.GetUniqueTaggedObject(stationId)
                    If tagged IsNot Nothing AndAlso TypeOf tagged Is Views.SegmentEditView Then
                        segmentEditView = tagged
                    End If
                End If

                If segmentEditView Is Nothing Then
                    DebugWriteExit("failed, segment editor Is Not Of type expected")
                    Return New PerformResult(PerformResult.ResultEnum.ActionValueNotValid, CommandResources.SegmentEditViewNotOpenForThatStationText)
                End If

                ' Any case that does not return, or a value with no case, leaves the Select and
                ' reaches the invalid-designator result at the end of the lambda.
                Select Case commandType

                    Case SegEditViewCommandTypeEnum.ShowWindow
                        segmentEditView.ShowWindow()
                        Return PerformResult.SuccessResult

                    Case SegEditViewCommandTypeEnum.HideWindow
                        segmentEditView.HideWindow()
                        Return PerformResult.SuccessResult

                    Case SegEditViewCommandTypeEnum.WindowState
                        ' WindowState needs a second parameter, parsed case-insensitively as a
                        ' TriState name; text that does not parse is echoed back in the error.
                        If parametersArray Is Nothing OrElse parametersArray.Count < 2 Then
                            Return New PerformResult(PerformResult.ResultEnum.NoParameters, CommandResources.ParametersRequiredStationText)
                        End If
                        Dim windowState As TriState
                        If Not [Enum].TryParse(parametersArray(1), True, windowState) Then
                            Return New PerformResult(PerformResult.ResultEnum.ActionValueNotValid, CommandResources.InvalidDesignatorColonText + parametersArray(1))
                        End If
                        segmentEditView.SetWindowState(windowState)
                        Return PerformResult.SuccessResult

                    Case SegEditViewCommandTypeEnum.ListTaggedObjects

                    Case SegEditViewCommandTypeEnum.SegmentType
                        ' A segment type of zero is reported as an empty message, not as the
                        ' enum's name; for example, a nonzero type comes back as its member name
                        ' in ResultMessage.
                        Dim playerSegmentType As PlayerSegmentManager.PlayerSegmentTypeEnum = segmentEditView.PlayerSegmentManager.PlayerSegmentType
                        Dim strSegmentType As String = String.Empty
                        If playerSegmentType <> 0 Then
                            strSegmentType = playerSegmentType.ToString()
                        End If

                        Dim result As PerformResult = PerformResult.SuccessResult
                        result.ResultMessage = strSegmentType

                        Return result

                    Case SegEditViewCommandTypeEnum.SetVoiceCurrentDuration
                        If parametersArray Is Nothing OrElse parametersArray.Count < 2 Then
                            Return New PerformResult(PerformResult.ResultEnum.NoParameters, CommandResources.ParametersRequiredStationDurationInSecondsText)
                        End If
                        ' The duration is parsed as Decimal in seconds and must be greater than
                        ' zero, so "2.5" becomes a 2.5 second TimeSpan, while "0", "-1" or "abc"
                        ' are rejected.
                        If String.IsNullOrEmpty(parametersArray(1)) Then
                            Return New PerformResult(PerformResult.ResultEnum.ActionValueNotValid, CommandResources.ParameterDurationmustBePositiveTimeSpanText)
                        End If

                        Dim durationSeconds As Decimal
                        If Not Decimal.TryParse(parametersArray(1), durationSeconds) OrElse durationSeconds <= 0 Then
                            Return New PerformResult(PerformResult.ResultEnum.ActionValueNotValid, CommandResources.ParameterDurationMustBePositiveDurationText)
                        End If

                        ' CDbl is needed because TimeSpan.FromSeconds takes a Double.
                        Dim setResult As Boolean = segmentEditView.PlayerSegmentManager.SendPreviewSetCurrentDurationCommand(TimeSpan.FromSeconds(CDbl(durationSeconds)))

                        ' The result code is Success even when the preview player refuses the new
                        ' duration; only ResultMessage tells Failed from Success, so callers must
                        ' read the message.
                        Dim completeResult As PerformResult = PerformResult.SuccessResult
                        If Not setResult Then
                            completeResult.ResultMessage = CommandResources.FailedText
                        Else
                            completeResult.ResultMessage = CommandResources.SuccessText
                        End If
                        Return completeResult

                    Case SegEditViewCommandTypeEnum.Status
                        If parametersArray Is Nothing OrElse parametersArray.Count < 2 Then
                            Return New PerformResult(PerformResult.ResultEnum.NoParameters, CommandResources.ParametersRequiredStationBroadcasterText)
                        End If

                        ' The second parameter chooses which player's status is serialized:
                        ' "PreviewStatus" or "MainStatus". Any other text, including empty, is
                        ' rejected with that text echoed.
                        Dim parameterCommand As String = parametersArray(1)

                        If String.IsNullOrEmpty(parameterCommand) Then
                            Return New PerformResult(PerformResult.ResultEnum.ActionValueNotValid, CommandResources.InvalidDesignatorColonText + parameterCommand)
                        End If

                        Dim result As PerformResult = PerformResult.SuccessResult

                        Dim serializedString As String
                        Select Case parameterCommand
                            Case "PreviewStatus"
                                serializedString = segmentEditView.PlayerSegmentManager.SerializePreviewPlayerStatus()
                                result.ResultMessage = serializedString
                                Return result
                            Case "MainStatus"
                                serializedString = segmentEditView.PlayerSegmentManager.SerializeMainPlayerStatus()
                                result.ResultMessage = serializedString
                                Return result
                            Case Else
                                Return New PerformResult(PerformResult.ResultEnum.ActionValueNotValid, CommandResources.InvalidDesignatorColonText + parameterCommand)
                        End Select

                    Case SegEditViewCommandTypeEnum.SetVoiceCurrentPosition
                        If parametersArray Is Nothing OrElse parametersArray.Count < 2 Then
                            Return New PerformResult(PerformResult.ResultEnum.NoParameters, CommandResources.ParametersRequiredStationPositionInSecondsText)
                        End If
                        ' The position rules match SetVoiceCurrentDuration: a positive number of
                        ' seconds, so a position of exactly 0 is rejected rather than seeking to
                        ' the start.
                        If String.IsNullOrEmpty(parametersArray(1)) Then
                            Return New PerformResult(PerformResult.ResultEnum.ActionValueNotValid, CommandResources.ParameterPositionmustBePositiveTimeSpanText)
                        End If

                        Dim positionSeconds As Decimal
                        If Not Decimal.TryParse(parametersArray(1), positionSeconds) OrElse positionSeconds <= 0 Then
                            Return New PerformResult(PerformResult.ResultEnum.ActionValueNotValid, CommandResources.ParameterPositionMustBePositiveTimeSpanText)
                        End If

                        ' As with the duration, the Boolean from the preview player changes only
                        ' the message text, never the Success code.
                        Dim setResult As Boolean = segmentEditView.PlayerSegmentManager.SendPreviewSetCurrentPositionCommand(TimeSpan.FromSeconds(CDbl(positionSeconds)))

                        Dim completeResult As PerformResult = PerformResult.SuccessResult
                        If Not setResult Then
                            completeResult.ResultMessage = CommandResources.FailedText
                        Else
                            completeResult.ResultMessage = CommandResources.SuccessText
                        End If
                        Return completeResult
                    ' AskApproval and Approve both close the voice link window with True; only
                    ' Cancel passes False.
                    Case SegEditViewCommandTypeEnum.AskApproval

                        segmentEditView.CloseVoiceLinkWindow(True)
                        Return PerformResult.SuccessResult

                    Case SegEditViewCommandTypeEnum.Approve

                        segmentEditView.CloseVoiceLinkWindow(True)
                        Return PerformResult.SuccessResult

                    Case SegEditViewCommandTypeEnum.Cancel

                        segmentEditView.CloseVoiceLinkWindow(False)
                        Return PerformResult.SuccessResult

                    Case SegEditViewCommandTypeEnum.StartNewVoiceTrack

                        ' Also reached through the StartNewVoiceLink alias; it opens the duration
                        ' form through the view model and reports Success without waiting for that
                        ' form's outcome.
                        Dim segmentEditViewModel As SegmentEditViewModel = segmentEditView.SegmentEditViewModel
                        Dim playerSegmentDescription As String = segmentEditViewModel.PlayerSegmentManager.PlayerSegment.Description
                        segmentEditViewModel.OpenDurationForm()

                        Return PerformResult.SuccessResult

                    Case SegEditViewCommandTypeEnum.StartAction

                    Case SegEditViewCommandTypeEnum.HotKey

                        ' parametersArray is known to be non-Nothing here from the check at the
                        ' top of the method, so only the count is tested.
                        If parametersArray.Count < 2 Then
                            Return New PerformResult(PerformResult.ResultEnum.NoParameters, CommandResources.ParametersRequiredStationText)
                        End If
                        Dim key As String = parametersArray(1)
                End Select

                ' Used for any verb that leaves the Select without returning; the text put into
                ' the message is the verb after the StartNewVoiceLink rewrite.
                Return New PerformResult(PerformResult.ResultEnum.ActionValueNotValid, CommandResources.InvalidDesignatorColonText + objectVerb)

            End Function)

        ' Runs back on the calling thread after Invoke has returned the lambda's result.
        DebugWriteExit("result: " & resultValue.ToString)
        Return resultValue
    End Function


End Class
End Namespace
