' Runs AI voice-link commands for a playout command processor, choosing the operation from a
' case-insensitive parse of the verb. Apart from the cloud and verb checks, each branch looks up
' the shared playout log for the station named in the first parameter. It then reads that log's AI
' voice link settings and answers InvalidDatabaseIdentifier when either is missing. Branches
' return default voice details, the list of available voices, expanded script text, generated or
' deleted media, or a GPT-written script, each wrapped in a PerformResult. Async library calls are
' blocked on with GetAwaiter().GetResult(), so each command finishes on the calling thread before
' it returns.
#Region "Imports"

Option Explicit On
Option Strict On

Imports GaldeLio.Common6
Imports GaldeLio.MyriadPlayout6.My.Resources
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.AzureMethods
Imports GaldeLio.MyriadDatabaseCore6.MyriadLog
Imports GaldeLio.MyriadDatabaseCore6.StationSettings
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Commands

#End Region

Namespace Commands

	Partial Public Class Processor
		Inherits ProcessorBase

		''' <summary>
		''' parametersArray(0) is always the station identifier, and the later indexes mean
		''' different things for each verb. The PerformResult carries a status, an optional message
		''' and an optional payload.
		''' </summary>
		Public Overrides Function HandleAiCommand(objectVerb As String, parametersArray() As String) As PerformResult
			EnterMethod2(DebugMode.PlayoutCore, "", "HandleAiCommand")

			' Checked before the verb, so even a blank verb reports "not supported" while
			' connected to Azure storage.
			If AzureStorage.IsConnected Then
				ExitMethod2(DebugMode.PlayoutCore, "failed, AI Commands are not supported in Myriad Cloud", "HandleAiCommand")
				Return New PerformResult(PerformResult.ResultEnum.ThisCommandNotSupportedInMyriadCloud, CommandResources.ThisCommandNotSupportedInMyriadCloudText)
			End If

			If String.IsNullOrWhiteSpace(objectVerb) Then
				ExitMethod2(DebugMode.PlayoutCore, "failed, no Verb", "HandleAiCommand")
				Return New PerformResult(PerformResult.ResultEnum.NoVerb, CommandResources.NoVerbText)
			End If

			' The TryParse return value is ignored. When parsing fails, aiType is reset to the
			' enum's default value, and any value that matches no Case reaches the BadVerb result
			' at the end.
			Dim aiType = AiCommandTypeEnum.None
			[Enum].TryParse(objectVerb, True, aiType)

			' Media store used by the mediaId branches below.
			Dim myriadMedia = My.Application.MyriadDatabase.Media

			' This runs after the verb parse, so an empty or missing array fails as NoParameters
			' even when the verb is unknown.
			If parametersArray Is Nothing OrElse parametersArray.Count < 1 Then
				ExitMethod2(DebugMode.PlayoutCore, "failed, no parameters", "HandleAiCommand")
				Return New PerformResult(PerformResult.ResultEnum.NoParameters, GeneralResources.NoParametersText)
			End If

			Dim localStationId = GetStationId(parametersArray(0), True)

			Select Case aiType

				Case AiCommandTypeEnum.GetDefaultVoice
					If parametersArray.Count < 1 Then
						ExitMethod2(DebugMode.PlayoutCore, "failed, missing stationId", "HandleAiCommand")
						Return New PerformResult(PerformResult.ResultEnum.NoParameters, CommandResources.ParametersRequiredStationIdText)
					End If

					' The null-conditional chain means both an unknown station log and absent AI
					' settings produce the same InvalidDatabaseIdentifier result.
					Dim myriadLog = My.Application.MyriadDatabase.GetSharedPlayoutLog(localStationId, True)
					Dim aiVoiceLinkSettings = myriadLog?.StationSettings?.AiVoiceLink
					If aiVoiceLinkSettings Is Nothing Then
						ExitMethod2(DebugMode.PlayoutCore, "failed, station could not be found", "HandleAiCommand")
						Return New PerformResult(PerformResult.ResultEnum.InvalidDatabaseIdentifier, DatabaseResources.InvalidStationIdText)
					End If

					' Each voice source keeps its own reference field, and only Azure carries a
					' style. With None the reference stays unset. An unrecognised source only
					' trips the assert in debug builds and still returns Success.
					Dim dvi = New DefaultVoiceInformation
					With aiVoiceLinkSettings
						dvi.VoiceSource = .VoiceSource
						dvi.VoiceRate = .VoiceRate
						Select Case .VoiceSource
							Case AiVoiceLinkSettingsClass.VoiceSourceEnum.Azure
								dvi.VoiceReference = .AzureVoiceReference
								dvi.VoiceStyle = .AzureVoiceStyle

							Case AiVoiceLinkSettingsClass.VoiceSourceEnum.ElevenLabs
								dvi.VoiceReference = .ElevenLabsVoiceReference

							Case AiVoiceLinkSettingsClass.VoiceSourceEnum.LocalTts
								dvi.VoiceReference = .LocalVoiceReference

							Case AiVoiceLinkSettingsClass.VoiceSourceEnum.None
								' do nothing

							Case Else 'unknown!
								Debug.Assert(1 = 0)
						End Select
					End With

					ExitMethod2(DebugMode.PlayoutCore, "", "HandleAiCommand")
					Return New PerformResult(PerformResult.ResultEnum.Success,, dvi)


				Case AiCommandTypeEnum.GetAvailableVoices
					If parametersArray.Count < 1 Then
						ExitMethod2(DebugMode.PlayoutCore, "failed, missing stationId", "HandleAiCommand")
						Return New PerformResult(PerformResult.ResultEnum.NoParameters, CommandResources.ParametersRequiredStationIdText)
					End If


					Dim myriadLog = My.Application.MyriadDatabase.GetSharedPlayoutLog(localStationId, True)
					Dim aiVoiceLinkSettings = myriadLog?.StationSettings?.AiVoiceLink
					If aiVoiceLinkSettings Is Nothing Then
						ExitMethod2(DebugMode.PlayoutCore, "failed, station could not be found", "HandleAiCommand")
						Return New PerformResult(PerformResult.ResultEnum.InvalidDatabaseIdentifier, DatabaseResources.InvalidStationIdText)
					End If

					Dim voicesByLocales As List(Of VoicesByLocale) = Nothing

					' The factory picks a voice generator for the station's settings and returns
					' Nothing when it cannot supply one.
					Dim gp = AiVoiceLinkGeneratorFactory.GetVoiceLinkGenerator(My.Application.MyriadDatabase, localStationId, aiVoiceLinkSettings)
					If gp Is Nothing Then
						ExitMethod2(DebugMode.PlayoutCore, "failed, could not get the voice provider from the factory", "HandleAiCommand")
						Return New PerformResult(PerformResult.ResultEnum.Failed, CommandResources.CouldNotFindVoiceProviderText)
					End If

					' voicesByLocales becomes Nothing when the call yields no result object or a
					' null Result, and that Nothing is still returned with Success.
					Dim voicesResult = gp.GetAvailableVoicesAsync(False, My.Application.MyriadDatabase.DatabaseName, localStationId).GetAwaiter().GetResult()
					voicesByLocales = voicesResult?.Result

					Return New PerformResult(PerformResult.ResultEnum.Success,, voicesByLocales)


				' Runs the script through the generation pipeline on a throwaway log item stamped
				' with the current UTC time. The payload is the processed script text, and no
				' audio is produced.
				Case AiCommandTypeEnum.GetNewMediaItemFromScript
					If parametersArray.Count < 2 Then
						ExitMethod2(DebugMode.PlayoutCore, "failed, missing stationId/script", "HandleAiCommand")
						Return New PerformResult(PerformResult.ResultEnum.NoParameters, CommandResources.ParametersRequiredStationidScriptText)
					End If

					Dim myriadLog = My.Application.MyriadDatabase.GetSharedPlayoutLog(localStationId, True)
					If myriadLog?.StationSettings?.AiVoiceLink Is Nothing Then
						ExitMethod2(DebugMode.PlayoutCore, "failed, station could not be found", "HandleAiCommand")
						Return New PerformResult(PerformResult.ResultEnum.InvalidDatabaseIdentifier, DatabaseResources.InvalidStationIdText)
					End If

					Dim scriptText = parametersArray(1)

					Dim overrideVoiceAndSettings As Boolean = False
					' The optional third parameter must read "True" or "False" in any case. Any
					' other text leaves the override off.
					If parametersArray.Count > 2 Then
						Boolean.TryParse(parametersArray(2), overrideVoiceAndSettings)
					End If

					Dim myLogItem = New LogItem(DateTime.UtcNow) With {
									.ItemType = MyriadCore6.MyriadItemTypes.AiVoiceLink
								}

					Dim myVoiceItem = New AiVoiceLinkItem(myLogItem)
					myVoiceItem.Sections = New List(Of AiVoiceLinkSection) From
									{
										New AiVoiceLinkSection(scriptText)
									}
					Dim result = myriadLog.GenerateAiVoiceLinkScriptAsync(myLogItem, myVoiceItem, Nothing, True, True, overrideVoiceAndSettings,
																							GenerateAiVoiceLinkScriptReason.Script, Nothing).GetAwaiter().GetResult()
					If result Is Nothing OrElse Not result.Result Then
						ExitMethod2(DebugMode.PlayoutCore, $"failed to generate script {result?.FailOrExceptionMessage}", "HandleAiCommand")
						Return New PerformResult(PerformResult.ResultEnum.Failed, String.Format(CommandResources.FailedToCreateAiScriptColonText, result?.FailOrExceptionMessage))
					End If

					ExitMethod2(DebugMode.PlayoutCore, "", "HandleAiCommand")
					Return New PerformResult(PerformResult.ResultEnum.Success,, myVoiceItem.GetScriptText)


				' Both verbs need stationId, script and mediaId. NewMediaItemFromScript
				' additionally skips audio generation when the stored script is unchanged.
				Case AiCommandTypeEnum.GenerateTextToSpeechAudio,
						 AiCommandTypeEnum.NewMediaItemFromScript
					If parametersArray.Count < 3 Then
						ExitMethod2(DebugMode.PlayoutCore, "failed, missing stationId/script/mediaId", "HandleAiCommand")
						Return New PerformResult(PerformResult.ResultEnum.NoParameters, CommandResources.ParametersRequiredStationidScriptMediaidText)
					End If

					Dim myriadLog = My.Application.MyriadDatabase.GetSharedPlayoutLog(localStationId, True)
					Dim aiVoiceLinkSettings = myriadLog?.StationSettings?.AiVoiceLink
					If aiVoiceLinkSettings Is Nothing Then
						ExitMethod2(DebugMode.PlayoutCore, "failed, station could not be found", "HandleAiCommand")
						Return New PerformResult(PerformResult.ResultEnum.InvalidDatabaseIdentifier, DatabaseResources.InvalidStationIdText)
					End If

					' A station with no voice source has nothing to synthesise with, so it is
					' rejected before any media work.
					If aiVoiceLinkSettings.VoiceSource = AiVoiceLinkSettingsClass.VoiceSourceEnum.None Then
						ExitMethod2(DebugMode.PlayoutCore, "failed, station does not have a VoiceSource", "HandleAiCommand")
						Return New PerformResult(PerformResult.ResultEnum.InvalidDatabaseIdentifier, CommandResources.AiVoiceLinkSettingsAreNotConfiguredForSpecifiedStationText)
					End If

					' Val reads the leading numeric part and CInt rounds half to even. For
					' example, "12.5" becomes 12, "42abc" becomes 42, and "abc" becomes 0, which
					' then has to pass IsMediaIdValid.
					Dim mediaId = CInt(Val(parametersArray(2)))

					If Not myriadMedia.IsMediaIdValid(mediaId) Then
						ExitMethod2(DebugMode.PlayoutCore, "failed, invalid mediaId", "HandleAiCommand")
						Return New PerformResult(PerformResult.ResultEnum.InvalidDatabaseIdentifier, MediaResources.InvalidMediaIdText)
					End If

					Dim scriptText = parametersArray(1)

					' A blank script deletes the existing media item instead of generating audio.
					' Success is returned with the delete result as payload, whatever that result
					' holds.
					If String.IsNullOrWhiteSpace(scriptText) Then
						Dim deleteResult = myriadMedia.DeleteItemAsync(mediaId, Nothing, True).GetAwaiter().GetResult()
						ExitMethod2(DebugMode.PlayoutCore, $"delete item result: {deleteResult.ToString}", "HandleAiCommand")
						Return New PerformResult(PerformResult.ResultEnum.Success,, deleteResult)
					End If

					Dim aiVoiceReference As String = ""
					Dim aiVoiceName As String = ""
					Dim aiVoiceRate As Double? = Nothing
					' The optional fourth parameter is a voice name, looked up among the available
					' voices to find its reference. If the generator, the list or the name is not
					' found, the reference stays empty or becomes Nothing, and the section
					' receives it as it stands.
					If parametersArray.Count >= 4 Then
						Dim v = parametersArray(3)
						If Not String.IsNullOrWhiteSpace(v) Then
							Dim gp = AiVoiceLinkGeneratorFactory.GetVoiceLinkGenerator(My.Application.MyriadDatabase, myriadLog.StationId, aiVoiceLinkSettings)
							If gp IsNot Nothing Then
								Dim rr = gp.GetAvailableVoicesAsync(False, My.Application.MyriadDatabase.DatabaseName, localStationId).GetAwaiter().GetResult()
								If rr?.Result IsNot Nothing Then
									aiVoiceReference = AiVoiceLinkGeneratorBase.GetVoiceInfoByName(v, rr.Result)?.Reference
								End If
							End If
						End If
					End If

					' The optional fifth parameter is used as the voice name exactly as given.
					If parametersArray.Count >= 5 AndAlso Not String.IsNullOrWhiteSpace(parametersArray(4)) Then
						aiVoiceName = parametersArray(4)
					End If

					' The optional sixth parameter is a rate parsed with the current culture. For
					' example, "1.2" gives 1.2, while "0" or unparseable text leaves Nothing, so
					' the default rate applies.
					If parametersArray.Count >= 6 AndAlso Not String.IsNullOrWhiteSpace(parametersArray(5)) Then
						Dim d As Double = Nothing
						If Double.TryParse(parametersArray(5), d) Then
							'zero rate will be to use default
							If d <> 0 Then
								aiVoiceRate = d
							End If
						End If
					End If

					' MediaId on the log item ties the generated audio to the target media item.
					Dim myLogItem = New LogItem(DateTime.UtcNow) With {
						.MediaId = mediaId,
						.ItemType = MyriadCore6.MyriadItemTypes.AiVoiceLink
					}

					Dim myVoiceItem = New AiVoiceLinkItem(myLogItem)
					myVoiceItem.Sections = New List(Of AiVoiceLinkSection) From
						{
							New AiVoiceLinkSection(aiVoiceReference, aiVoiceName, aiVoiceRate) With
							{
								.ScriptText = scriptText
							}
						}

					' The override is fixed at False here, unlike GetNewMediaItemFromScript, which
					' takes it from a parameter.
					Dim overrideVoiceAndSettings As Boolean = False

					' Script generation must run before media generation, because its processed
					' text becomes the item title and is what the unchanged-script check compares
					' against.
					Dim result = myriadLog.GenerateAiVoiceLinkScriptAsync(
										myLogItem,
										myVoiceItem,
										Nothing,
										True,
										True,
										overrideVoiceAndSettings,
										GenerateAiVoiceLinkScriptReason.Script,
										Nothing).GetAwaiter().GetResult()

					If result Is Nothing OrElse Not result.Result Then
						ExitMethod2(DebugMode.PlayoutCore, $"failed to generate script {result?.FailOrExceptionMessage}", "HandleAiCommand")
						Return New PerformResult(PerformResult.ResultEnum.Failed, String.Format(CommandResources.FailedToCreateAiScriptColonText, result?.FailOrExceptionMessage))
					End If

					myLogItem.ItemTitle = myVoiceItem.GetScriptText


					' The processed script is compared, ignoring case, with the stored item's
					' AiScript note. When they match, the stored item is returned as if it had
					' been rewritten and no audio is generated. A missing or empty note skips this
					' shortcut.
					If aiType = AiCommandTypeEnum.NewMediaItemFromScript Then
						Dim mediaItem = myriadMedia.ReadItem(mediaId, localStationId, MyriadCore6.MediaItemAdditionalInfoEnum.Notes, False, True)
						If mediaItem IsNot Nothing Then
							' check to see if it has any changes
							Dim note = mediaItem.GetFirstAvailableNote(NoteType.NotesTypeEnum.AiScript)
							If note?.Notes > "" AndAlso note.Notes.Equals(myVoiceItem.GetScriptText, StringComparison.InvariantCultureIgnoreCase) Then
								'is same script as database, no changes!  
								ExitMethod2(DebugMode.PlayoutCore, "", "HandleAiCommand")
								Return New PerformResult(PerformResult.ResultEnum.Success,, mediaItem) 'pretend we wrote it
							End If
						End If
					End If

					' A null Result, as well as a null return, counts as failure. On success the
					' generated result is the payload.
					Dim voiceResult = myriadLog.GenerateAiVoiceLinkMediaAsync(myLogItem, myVoiceItem, Nothing).GetAwaiter().GetResult()
					If voiceResult?.Result Is Nothing Then
						ExitMethod2(DebugMode.PlayoutCore, $"failed to generate media {voiceResult?.FailOrExceptionMessage()}", "HandleAiCommand")
						Return New PerformResult(PerformResult.ResultEnum.Failed, String.Format(CommandResources.FailedToCreateAiMedia0Text, voiceResult?.FailOrExceptionMessage()))
					End If

					ExitMethod2(DebugMode.PlayoutCore, "", "HandleAiCommand")
					Return New PerformResult(PerformResult.ResultEnum.Success,, voiceResult?.Result)


				' Needs stationId and a user message. The station must also have a GPT source
				' configured, checked after the settings exist.
				Case AiCommandTypeEnum.GenerateNewScriptUsingGpt
					If parametersArray.Count < 2 Then
						ExitMethod2(DebugMode.PlayoutCore, "failed, missing stationId/script", "HandleAiCommand")
						Return New PerformResult(PerformResult.ResultEnum.NoParameters, CommandResources.ParametersRequiredStationidScriptText)
					End If

					Dim myriadLog = My.Application.MyriadDatabase.GetSharedPlayoutLog(localStationId, True)
					Dim aiVoiceLinkSettings = myriadLog?.StationSettings?.AiVoiceLink
					If aiVoiceLinkSettings Is Nothing Then
						ExitMethod2(DebugMode.PlayoutCore, "failed, station could not be found", "HandleAiCommand")
						Return New PerformResult(PerformResult.ResultEnum.InvalidDatabaseIdentifier, DatabaseResources.InvalidStationIdText)
					End If

					If aiVoiceLinkSettings.GptSource = AiVoiceLinkSettingsClass.GptSourceEnum.None Then
						ExitMethod2(DebugMode.PlayoutCore, "failed, station does not have GPT configured", "HandleAiCommand")
						Return New PerformResult(PerformResult.ResultEnum.InvalidDatabaseIdentifier, CommandResources.AiGptSettingsAreNotConfiguredForSpecifiedStationText)
					End If

					Dim userMessage = parametersArray(1)

					' Only a message containing "{" goes through script generation first. Its
					' output replaces the message only when generation reports success; otherwise
					' the original text is kept.
					If userMessage > "" AndAlso userMessage.IndexOf("{", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
						Dim myLogItem = New LogItem(DateTime.UtcNow) With {
							.ItemType = MyriadCore6.MyriadItemTypes.AiVoiceLink
						}

						Dim myVoiceItem = New AiVoiceLinkItem(myLogItem)
						myVoiceItem.Sections = New List(Of AiVoiceLinkSection) From
						{
							New AiVoiceLinkSection(userMessage)
						}
						Dim result = myriadLog.GenerateAiVoiceLinkScriptAsync(myLogItem, myVoiceItem, Nothing, True, True, False,
																							GenerateAiVoiceLinkScriptReason.Script, Nothing).GetAwaiter().GetResult()
						If result?.Result = True Then
							userMessage = myVoiceItem.GetScriptText
						End If
					End If

					'update <item> with description about next items
					For Each s In NextItemPrefixes
						' Each prefix is replaced without regard to case by a resource description
						' of the next song. Appending "" keeps the value a string, because Replace
						' returns Nothing for an empty input.
						userMessage = Replace(userMessage, s, CommandResources.AiInformationAboutNextSongText, compare:=CompareMethod.Text) & ""
					Next
					' The closing instruction line is always appended, even when the message was
					' empty.
					userMessage &= vbNewLine & CommandResources.CreateAiScriptUsingAboveInformationText

					Try
						' Nothing cancels this token source, so the chat call runs until it
						' completes or throws.
						Dim cts As New Threading.CancellationTokenSource
						Dim result = myriadLog.GetOpenAiChatResponseAsync(aiVoiceLinkSettings, userMessage, "", True, Nothing, cts.Token).GetAwaiter().GetResult()
						Debug.Assert(result > "")
						' A blank reply is a failure; the assert above only fires in debug builds.
						If String.IsNullOrWhiteSpace(result) Then
							ExitMethod2(DebugMode.PlayoutCore, "GPT did not return a script", "HandleAiCommand")
							Return New PerformResult(PerformResult.ResultEnum.Failed, CommandResources.GptDidNotReturnScriptText)
						End If
						ExitMethod2(DebugMode.PlayoutCore, "", "HandleAiCommand")
						Return New PerformResult(PerformResult.ResultEnum.Success,, result)
					Catch ex As Exception
						Dim error50501 = ReportError(CommandResources.SendingScriptToGptToBeRewrittenErrorText, ex, True)
						ExitMethod2(DebugMode.PlayoutCore, "Failed", "HandleAiCommand")
						Return New PerformResult(PerformResult.ResultEnum.Failed, error50501)
					End Try

			End Select

			' Reached by any verb value that has no Case above, including None.
			ExitMethod2(DebugMode.PlayoutCore, "failed, unknown command", "HandleAiCommand")
			Return New PerformResult(PerformResult.ResultEnum.BadVerb, String.Format(CommandResources.InvalidVerbColonText, objectVerb))
		End Function

	End Class

End Namespace
