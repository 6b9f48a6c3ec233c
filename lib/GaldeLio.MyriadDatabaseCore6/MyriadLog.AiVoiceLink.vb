Imports System.IO
Imports System.Net.Http
Imports System.Threading
Imports GaldeLio.MyriadMediaEngineCore6
Imports Newtonsoft.Json.Linq

Namespace GaldeLio.MyriadDatabaseCore6
    Partial Public Class MyriadLog
        ''' <summary>Why a voice link's script is made.</summary>
        Public Enum GenerateAiVoiceLinkScriptReason
            Script
        End Enum

        ''' <summary>
        ''' Makes the voice link's script: in each section the {placeholders} are filled from the
        ''' log (the items before and after the voice link, the station, the time); unless the
        ''' sections' own voices and settings are to be kept, the station's voice and rate fill
        ''' those the sections leave empty. relatedItems Nothing reads the items of the voice
        ''' link's hour.
        ''' </summary>
        Public Async Function GenerateAiVoiceLinkScriptAsync(logItem As LogItem, voiceItem As AiVoiceLinkItem, relatedItems As List(Of LogItem), readRelatedItems As Boolean, silentMode As Boolean,
                                                             overrideVoiceAndSettings As Boolean, reason As GenerateAiVoiceLinkScriptReason, cancellationToken As CancellationToken?) As Task(Of BooleanResult)
            ' Fails before anything is read or changed, with the message as the result's reason.
            If logItem Is Nothing OrElse voiceItem Is Nothing Then Return New BooleanResult(False, "No voice link to make the script of")
            Dim items = relatedItems
            ' The hour is read only when the caller gave no items, asked for them to be read, and
            ' the voice link sits in an hour (SequenceBase above 0). The read runs off the calling
            ' thread, from the hour's first index to its last.
            If items Is Nothing AndAlso readRelatedItems AndAlso logItem.ItemSequence.SequenceBase > 0 Then
                Dim hourUtc = LogItemSequence.GetUtcDateTimeFromSequenceBase(logItem.ItemSequence.SequenceBase)
                items = Await Task.Run(Function() ReadItems(GetSequenceWithHourStartIndex(hourUtc), GetSequenceWithLastIndex(hourUtc), LogItemAdditionalInfoEnum.None, Nothing, silentMode)?.ToList)
            End If
            ' A failed read (ReadItems gives Nothing) or a skipped read leaves an empty list, so
            ' the previous and next values are all Nothing.
            items = If(items, New List(Of LogItem))
            ' The voice link is matched by its base and index, not its Reference. When it isn't in
            ' the list, index is -1 and both neighbours stay Nothing. At index 0 there is only a
            ' next item, items(1).
            Dim index = items.FindIndex(Function(i) i.ItemSequence.SequenceBase = logItem.ItemSequence.SequenceBase AndAlso i.ItemSequence.SequenceIndex = logItem.ItemSequence.SequenceIndex)
            Dim previousItem = If(index > 0, items(index - 1), Nothing)
            Dim nextItem = If(index >= 0 AndAlso index < items.Count - 1, items(index + 1), Nothing)
            ' Keys ignore case, so {stationname} and {StationName} both match. A value may be
            ' Nothing when a neighbour, its artist or the station info is missing.
            Dim values As New Dictionary(Of String, String)(StringComparer.InvariantCultureIgnoreCase) From {
                {"PreviousTitle", previousItem?.ItemTitle}, {"PreviousArtist", previousItem?.Artists.FirstOrDefault?.ArtistName},
                {"NextTitle", nextItem?.ItemTitle}, {"NextArtist", nextItem?.Artists.FirstOrDefault?.ArtistName},
                {"StationName", StationInfo?.StationName}, {"Time", logItem.EstimatedStartDateTimeUtc.ToLocalTime.ToShortTimeString}}
            Dim voice = StationSettings?.AiVoiceLink
            For Each section In voiceItem.Sections
                ' Only {word} placeholders are replaced. A known key with a Nothing value becomes
                ' "", and an unknown one such as {Weather} is left as written. For example, "Next:
                ' {nexttitle}" with NextTitle "Song" becomes "Next: Song". The sections are
                ' changed in place, and a Nothing script becomes "".
                section.ScriptText = Text.RegularExpressions.Regex.Replace(If(section.ScriptText, ""), "\{(\w+)\}", Function(m) If(values.ContainsKey(m.Groups(1).Value), If(values(m.Groups(1).Value), ""), m.Value))
                ' Only gaps are filled: an empty VoiceReference and a Nothing VoiceRate. A
                ' section's own values stay, and overrideVoiceAndSettings leaves every section as
                ' it is.
                If Not overrideVoiceAndSettings AndAlso voice IsNot Nothing Then
                    If String.IsNullOrEmpty(section.VoiceReference) Then section.VoiceReference = GetDefaultVoiceReference(voice)
                    If section.VoiceRate Is Nothing Then section.VoiceRate = voice.VoiceRate
                End If
            Next
            ' Once past the first check the result is always success; the changes live only in the
            ' section objects passed in.
            Return New BooleanResult(True)
        End Function

        ''' <summary>
        ''' Picks the voice reference that matches the station's voice source; any other source
        ''' gives "", which leaves the section's voice empty.
        ''' </summary>
        Private Shared Function GetDefaultVoiceReference(settings As StationSettings.AiVoiceLinkSettingsClass) As String
            Select Case settings.VoiceSource
                Case StationSettings.AiVoiceLinkSettingsClass.VoiceSourceEnum.Azure
                    Return settings.AzureVoiceReference
                Case StationSettings.AiVoiceLinkSettingsClass.VoiceSourceEnum.ElevenLabs
                    Return settings.ElevenLabsVoiceReference
                Case StationSettings.AiVoiceLinkSettingsClass.VoiceSourceEnum.LocalTts
                    Return settings.LocalVoiceReference
                Case Else
                    Return ""
            End Select
        End Function

        ''' <summary>
        ''' Speaks the voice link's script (in its first section's voice and rate) and writes it as
        ''' the voice link's media item, with the script kept as the item's AI script note.
        ''' </summary>
        Public Async Function GenerateAiVoiceLinkMediaAsync(logItem As LogItem, voiceItem As AiVoiceLinkItem, cancellationToken As CancellationToken?) As Task(Of ObjectResult(Of MediaItem))
            ' Nothing here means the station's settings give no usable voice source, and no speech
            ' is attempted.
            Dim generator = AiVoiceLinkGeneratorFactory.GetVoiceLinkGenerator(Database, StationId, StationSettings?.AiVoiceLink)
            If generator Is Nothing Then Return New ObjectResult(Of MediaItem)(Nothing, "The station's voice source is not available")
            ' All of the script is spoken in the first section's voice and rate; the voices of the
            ' other sections are not used here. With no sections, Nothing is passed for both.
            Dim script = voiceItem.GetScriptText
            Dim firstSection = voiceItem.Sections.FirstOrDefault
            ' The wave file lives only for this call: the Finally deletes it after the import,
            ' after a failure and after an exception alike.
            Dim waveFile = GetTempFilename(".wav")
            Try
                Dim spoken = Await generator.GenerateSpeechAsync(script, firstSection?.VoiceReference, firstSection?.VoiceRate, waveFile)
                ' A failed speech step ends the call with the generator's message, and nothing is
                ' imported.
                If Not spoken.Result Then Return New ObjectResult(Of MediaItem)(Nothing, spoken.FailOrExceptionMessage)
                Dim params As New MyriadMedia.ImportMediaFileParams
                ' The log item's own title is kept when it has one; otherwise the script text
                ' itself becomes the title.
                params.Settings.ForceItemTitle = If(logItem.ItemTitle, script)
                params.Settings.ForceNotes = New List(Of MediaNote) From {New MediaNote(script, NoteType.NotesTypeEnum.AiScript)}
                ' The spoken file is imported under the log item's MediaId, with the script
                ' attached as an AI script note.
                Dim imported = Await Database.Media.ImportMediaFileAsync(logItem.MediaId, waveFile, params, True)
                ' On a failed import the media item is Nothing and the import's FailureReason is
                ' the message.
                Return New ObjectResult(Of MediaItem)(If(imported.Success, imported.MediaItem, Nothing), imported.FailureReason)
            Finally
                If File.Exists(waveFile) Then File.Delete(waveFile)
            End Try
        End Function

        ''' <summary>
        ''' Asks the station's chat service for its reply to the message (after the system message
        ''' and any earlier turns, each a role and its text); Nothing when there is no service or no reply.
        ''' </summary>
        Public Async Function GetOpenAiChatResponseAsync(settings As StationSettings.AiVoiceLinkSettingsClass, userMessage As String, systemMessage As String, silentMode As Boolean,
                                                         history As List(Of KeyValuePair(Of String, String)), cancellationToken As CancellationToken) As Task(Of String)
            ' Any source other than OpenAi, or no settings, returns Nothing without a request
            ' being made.
            If settings Is Nothing OrElse settings.GptSource <> StationSettings.AiVoiceLinkSettingsClass.GptSourceEnum.OpenAi Then Return Nothing
            ' Messages go in chat order: the system message (when not empty), then each history
            ' turn (Key as role, Value as text), then the user message. For example, one earlier
            ' turn gives system, user, assistant, user.
            Dim messages As New JArray
            If Not String.IsNullOrEmpty(systemMessage) Then messages.Add(New JObject From {{"role", "system"}, {"content", systemMessage}})
            For Each turn In If(history, New List(Of KeyValuePair(Of String, String)))
                messages.Add(New JObject From {{"role", turn.Key}, {"content", turn.Value}})
            Next
            messages.Add(New JObject From {{"role", "user"}, {"content", userMessage}})
            Dim body As New JObject From {{"model", settings.OpenAiModel}, {"messages", messages}}
            ' A new HttpClient and request are made and disposed for each call.
            Using client As New HttpClient, request As New HttpRequestMessage(HttpMethod.Post, "https://api.openai.com/v1/chat/completions")
                request.Headers.Authorization = New Headers.AuthenticationHeaderValue("Bearer", settings.OpenAiApiKey)
                request.Content = New StringContent(body.ToString, Text.Encoding.UTF8, "application/json")
                ' The cancellation token only governs sending the request and receiving its
                ' response.
                Using response = Await client.SendAsync(request, cancellationToken)
                    Dim reply = Await response.Content.ReadAsStringAsync()
                    ' On an error status the reply body becomes the reported exception's text,
                    ' with the numeric status code in the message, unless silentMode is set; the
                    ' caller gets Nothing.
                    If Not response.IsSuccessStatusCode Then
                        If Not silentMode Then ReportError($"Asking the chat service ({CInt(response.StatusCode)})", New HttpRequestException(reply), False)
                        Return Nothing
                    End If
                    ' The reply is the first choice's message content; Nothing when that path is
                    ' absent from the JSON.
                    Return JObject.Parse(reply).SelectToken("choices[0].message.content")?.ToString
                End Using
            End Using
        End Function
    End Class
End Namespace
