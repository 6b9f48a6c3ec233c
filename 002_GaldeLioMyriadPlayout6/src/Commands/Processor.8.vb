' Runs text recorder commands against the audio recorders of a media engine and wraps each outcome
' in a PerformResult. The verb is parsed case-insensitively into RecorderCommandTypeEnum. The
' first parameter is resolved to a station id, which picks that open station's media engine; when
' no station is found, the application-wide engine is used. Query verbs are answered before any
' parameter check. Action verbs then need a recorder index and further positional parameters. Each
' return is preceded by an ExitMethod2 call that pairs with the EnterMethod2 at entry.
#Region "Imports"
Imports GaldeLio.Common6
Imports GaldeLio.MyriadPlayoutCore6.Commands
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.SmoothStream6.AudioRecorderBase
Imports Newtonsoft.Json
#End Region 'Imports


Namespace Commands
  Partial Public Class Processor
    Inherits ProcessorBase

#Region "Private Methods"
    ''' <summary>
    ''' Positional parameters are station id, recorder index, then verb-specific values. Recorder
    ''' indexes are 1-based and checked against NumberDevices.
    ''' </summary>
    Public Overrides Function HandleRecorderCommand(ByVal objectVerb As String, ByVal parametersArray() As String) As PerformResult
      Const DebugThis As Boolean = True
      Const DebugMe As DebugMode = Debug2ModeGlobal Or DebugMode.Enter

      ___BRDebug.EnterMethod2(DebugMe, "")

      If String.IsNullOrWhiteSpace(objectVerb) Then
        ___BRDebug.ExitMethod2(DebugMe, "failed, no Verb")
        Return New PerformResult(PerformResult.ResultEnum.NoVerb, MyriadPlayoutCore6.My.Resources.CommandResources.NoVerbText)
      End If

      ' When the verb text does not parse, TryParse leaves the enum's default value. Such verbs
      ' pass through both Select blocks and reach the unknown-verb result unless that default is
      ' itself a handled member.
      Dim myCommandVerb As ProcessorBase.RecorderCommandTypeEnum = Nothing
      Dim myStationId As Int32
      Dim myStationInfo As ActiveStationInfo
      Dim myMediaEngine As MediaEngine

      [Enum].TryParse(Of MyriadPlayoutCore6.Commands.ProcessorBase.RecorderCommandTypeEnum)(objectVerb, True, myCommandVerb)

      ' An empty array replaces Nothing, so the Count checks and indexing below work on a real
      ' array.
      If parametersArray Is Nothing Then
        parametersArray = {}
      End If
      ' When no parameters are given, an empty station string is passed. A negative result means
      ' no station was identified, and the Else branch falls back to the application media engine.
      myStationId = GetStationId(If(parametersArray.Count = 0, "", parametersArray(0)), False)
      If myStationId >= 0 Then
        myStationInfo = Nothing

        ' A station id that is present but not in ActiveStations is rejected rather than falling
        ' back to the shared engine.
        If Not My.Application.ActiveStations.TryGetValue(myStationId, myStationInfo) Then
          ___BRDebug.ExitMethod2(DebugMe, "failed, station not open")
          Return New PerformResult(PerformResult.ResultEnum.BadParameter, MyriadDatabaseCore6.My.Resources.DatabaseResources.StationNotOpenText)
        End If

        ' The null-conditional also covers a Nothing value stored in the dictionary for this id.
        If myStationInfo?.MediaEngine Is Nothing Then
          ___BRDebug.ExitMethod2(DebugMe, "failed, station does not have a Media Engine")
          Return New PerformResult(PerformResult.ResultEnum.BadParameter, MyriadPlayoutCore6.My.Resources.CommandResources.StationDoesNotHaveMediaEngineText)
        End If
        myMediaEngine = myStationInfo.MediaEngine

      Else
        myMediaEngine = My.Application.MediaEngine
      End If

      Select Case myCommandVerb

        ' Count queries need no parameters beyond the optional station id and return the count as
        ' the result value.
        Case RecorderCommandTypeEnum.GetNumberRecorders

          ___BRDebug.ExitMethod2(DebugMe, "success")
          Return New PerformResult(PerformResult.ResultEnum.Success, "", myMediaEngine.MediaRecorders.NumberDevices)

        Case RecorderCommandTypeEnum.GetNumberAvailableRecorders

          ___BRDebug.ExitMethod2(DebugMe, "success")
          Return New PerformResult(PerformResult.ResultEnum.Success, "", myMediaEngine.MediaRecorders.GetAvailableDeviceCount(MediaDeviceBase.StatusBaseEnum.None))

        Case RecorderCommandTypeEnum.GetRecordersStatus

          Dim myRecordersStatusResult As IEnumerable(Of RecorderStatusResult)
          ' The query is deferred and only runs inside SerializeObject, so recorder states are
          ' read at serialisation time. The typed range variable casts every device value to
          ' MediaRecorderAudio. StationId is always written as 0. ItemTitle is empty when a
          ' recorder has no media item.
          myRecordersStatusResult =
            From r As MediaRecorderAudio In myMediaEngine.MediaRecorders.Devices.Values
            Select New RecorderStatusResult With {
              .RecorderIndex = r.Reference,
              .StationId = 0,
              .Status = r.Status,
              .MediaId = r.MediaId,
              .ItemTitle = If(r.MediaItem Is Nothing, "", r.MediaItem.ItemTitle)
            }

          ___BRDebug.ExitMethod2(DebugMe, "success")
          Return New PerformResult(PerformResult.ResultEnum.Success, "", JsonConvert.SerializeObject(myRecordersStatusResult))
      End Select

      ' Every verb handled below needs at least the station id slot, so an empty array stops here
      ' with NoParameters.
      If parametersArray Is Nothing OrElse parametersArray.Count < 1 Then
        ___BRDebug.ExitMethod2(DebugMe, "failed, no parameters")
        Return New PerformResult(PerformResult.ResultEnum.NoParameters, Localisation.My.Resources.GeneralResources.NoParametersText)
      End If

      Select Case myCommandVerb

        ' These verbs act on one recorder and need at least two parameters: station id and
        ' recorder index.
        Case RecorderCommandTypeEnum.WaitForLevel, RecorderCommandTypeEnum.StopRecording, RecorderCommandTypeEnum.AbandonRecording, RecorderCommandTypeEnum.PauseRecording, RecorderCommandTypeEnum.ResumeRecording

          Dim myRecorderIndex As Int32 = 0
          If parametersArray.Count <= 1 Then
            ___BRDebug.ExitMethod2(DebugMe, "failed, missing parameters")
            Return New PerformResult(PerformResult.ResultEnum.NoParameters, MyriadPlayoutCore6.My.Resources.CommandResources.ParametersRequiredStationidRecorderindexText)
          Else
            ' Val reads the leading number and converts it to Int32. For example, "3" gives 3,
            ' while "abc" gives 0, which the range check below rejects as BadParameter.
            myRecorderIndex = Val(parametersArray(1))
          End If

          If Not ModGeneral.IsInRange(myRecorderIndex, 1, myMediaEngine.MediaRecorders.NumberDevices) Then
            ___BRDebug.ExitMethod2(DebugMe, "failed, invalid RecorderIndex:" & myRecorderIndex.ToString)
            Return New PerformResult(PerformResult.ResultEnum.BadParameter,
                                     String.Format(MyriadPlayoutCore6.My.Resources.CommandResources.RecorderInvalidRecorderindexColonText, myRecorderIndex))
          End If

          Dim myRecorderX As MediaRecorderAudio = myMediaEngine.MediaRecorders.Devices(myRecorderIndex)
          Dim mySuccess As Boolean = False
          ' Each action is tagged with the Command source so the recorder's events can tell it
          ' apart from other triggers. Each call's Boolean result decides Success or Failed.
          Select Case myCommandVerb
            Case RecorderCommandTypeEnum.StopRecording
              mySuccess = myRecorderX.CloseAndSaveRecording(MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.Command)

            Case RecorderCommandTypeEnum.AbandonRecording
              mySuccess = myRecorderX.AbandonRecording(MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.Command)

            Case RecorderCommandTypeEnum.PauseRecording
              mySuccess = myRecorderX.PauseRecording(MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.Command)

            Case RecorderCommandTypeEnum.ResumeRecording
              mySuccess = myRecorderX.ResumeRecording(MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.Command)

            Case RecorderCommandTypeEnum.WaitForLevel
              mySuccess = myRecorderX.WaitForLevel(MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.Command)

          End Select
          If mySuccess Then
            ___BRDebug.ExitMethod2(DebugMe, "success")
            Return New PerformResult(PerformResult.ResultEnum.Success)
          Else
            ___BRDebug.ExitMethod2(DebugMe, "failed")
            ' The failure message includes the enum name of the verb, not the raw text that was
            ' sent.
            Return New PerformResult(PerformResult.ResultEnum.Failed, String.Format(MyriadPlayoutCore6.My.Resources.CommandResources.FailedToExecuteCommand0FailedText, myCommandVerb))
          End If

        ' Record needs four parameters (station id, recorder index, media id, start mode).
        ' RecordToFile needs only station id and recorder index, and its media id stays 0.
        Case RecorderCommandTypeEnum.Record, RecorderCommandTypeEnum.RecordToFile

          Dim myRecorderIndex As Int32 = 0
          Dim myMediaId As Int32 = 0

          If myCommandVerb = RecorderCommandTypeEnum.Record Then
            If parametersArray.Count <= 3 Then
              ___BRDebug.ExitMethod2(DebugMe, "failed, missing parameters")
              Return New PerformResult(PerformResult.ResultEnum.NoParameters, MyriadPlayoutCore6.My.Resources.CommandResources.ParametersRequiredStationidRecorderindexMediaidStartmodeText)
            End If
            myRecorderIndex = Val(parametersArray(1))
            myMediaId = Val(parametersArray(2))

            ' A media id of 0, including non-numeric text parsed by Val, is refused before any
            ' recorder is chosen.
            If myMediaId = 0 Then
              ___BRDebug.ExitMethod2(DebugMe, "failed, no mediaId specified")
              Return New PerformResult(PerformResult.ResultEnum.Failed, MyriadMediaEngineCore6.My.Resources.MediaResources.NoMediaIdSpecifiedText)
            End If
          Else
            If parametersArray.Count <= 1 Then
              ___BRDebug.ExitMethod2(DebugMe, "failed, missing parameters")
              Return New PerformResult(PerformResult.ResultEnum.NoParameters, MyriadPlayoutCore6.My.Resources.CommandResources.ParametersRequiredStationidRecorderindexText)
            Else
              myRecorderIndex = Val(parametersArray(1))
            End If
          End If

          ' A recorder index of 0 asks for automatic selection. First, GetDeviceIndexByMediaId is
          ' called with the media id, which is 0 for RecordToFile. If that still gives 0, any
          ' available audio recorder is taken.
          If myRecorderIndex = 0 Then
            myRecorderIndex = myMediaEngine.MediaRecorders.GetDeviceIndexByMediaId(myMediaId, 0, MediaDeviceBase.StatusBaseEnum.OpenFault)
          End If

          If myRecorderIndex = 0 Then
            myRecorderIndex = myMediaEngine.MediaRecorders.GetAvailableDeviceIndex(MediaContentTypesEnum.Audio)
            ' A zero index after both lookups means no recorder could be chosen, so the command
            ' fails.
            If myRecorderIndex = 0 Then
              ___BRDebug.ExitMethod2(DebugMe, "failed, no available Recorders")
              Return New PerformResult(PerformResult.ResultEnum.Failed, MyriadPlayoutCore6.My.Resources.CommandResources.RecorderNoAvailableRecordersText)
            End If
          Else

            ' Only an index that the caller gave explicitly is range-checked; an index chosen
            ' automatically above is used as returned.
            If Not ModGeneral.IsInRange(myRecorderIndex, 1, myMediaEngine.MediaRecorders.NumberDevices) Then
              ___BRDebug.ExitMethod2(DebugMe, "failed, invalid RecorderIndex:" & myRecorderIndex.ToString)
              Return New PerformResult(PerformResult.ResultEnum.BadParameter,
                                       String.Format(MyriadPlayoutCore6.My.Resources.CommandResources.RecorderInvalidRecorderindexColonText, myRecorderIndex))
            End If
          End If

          Dim myRecorderX As MediaRecorderAudio = myMediaEngine.MediaRecorders.Devices(myRecorderIndex)
          If myCommandVerb = RecorderCommandTypeEnum.Record Then
            Dim myStartMode As RecordFileParams.StartModeEnum = RecordFileParams.StartModeEnum.PlayoutPlayer
            ' The start mode is parsed case-insensitively from the fourth parameter. An invalid
            ' value returns a message listing the accepted modes.
            If Not [Enum].TryParse(parametersArray(3), True, myStartMode) Then
              ___BRDebug.ExitMethod2(DebugMe, "failed, invalid startMode: " & parametersArray(3))
              Return New PerformResult(PerformResult.ResultEnum.NoParameters, String.Format(MyriadPlayoutCore6.My.Resources.CommandResources.RecorderInvalidStartModeValidValuesColonText, GetValidRecorderStartModeString()))
            End If
            Dim myRecordMediaItemParams As New DesktopAppShared.RecordMediaItemParams With {
                .ForceStartMode = myStartMode
              }

            ' The async call is waited on synchronously. GetAwaiter().GetResult() blocks this
            ' thread and rethrows the task's original exception rather than an AggregateException.
            If DesktopAppShared.RecordMediaItemAsync(myMediaId, myRecordMediaItemParams).GetAwaiter().GetResult() Then
              ___BRDebug.ExitMethod2(DebugMe, "success")
              Return New PerformResult(PerformResult.ResultEnum.Success)
            Else
              ___BRDebug.ExitMethod2(DebugMe, "failed")
              Return New PerformResult(PerformResult.ResultEnum.Failed, MyriadPlayoutCore6.My.Resources.CommandResources.RecorderFailedToRecordText)
            End If

          Else
            ' RecordToFile asks the chosen recorder directly, with default request parameters and
            ' the Command source.
            Dim myRequestRecordItemParams As New MediaRecorderAudio.RequestRecordItemParams

            If myRecorderX.RequestRecordItem(myRequestRecordItemParams, MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.Command) Then
              ___BRDebug.ExitMethod2(DebugMe, "success")
              Return New PerformResult(PerformResult.ResultEnum.Success)
            Else
              ___BRDebug.ExitMethod2(DebugMe, "failed")
              Return New PerformResult(PerformResult.ResultEnum.Failed, MyriadPlayoutCore6.My.Resources.CommandResources.RecorderFailedToRecordText)
            End If

          End If

        ' UpdateRecording changes the metadata of a recording in progress. It needs station id,
        ' recorder index, item title and artist name; a fifth parameter may give a description.
        Case RecorderCommandTypeEnum.UpdateRecording

          Dim myRecorderIndex As Int32 = 0
          If parametersArray.Count < 4 Then
            ___BRDebug.ExitMethod2(DebugMe, "failed, missing parameters")
            Return New PerformResult(PerformResult.ResultEnum.NoParameters, MyriadPlayoutCore6.My.Resources.CommandResources.ParametersRequiredStationidRecorderindexItemtitleArtistnameText)
          Else
            myRecorderIndex = Val(parametersArray(1))
          End If

          ' A Nothing title element becomes an empty string, so the title is always overwritten.
          Dim myItemTitle As String = If(parametersArray(2), "")

          Dim myArtistName As String = If(parametersArray.Count >= 4, parametersArray(3), Nothing)
          ' Without a fifth parameter the description stays Nothing, and the recorder's existing
          ' description is left unchanged.
          Dim myDescription As String = If(parametersArray.Count >= 5, parametersArray(4), Nothing)

          ' A recorder index of 0, including non-numeric input, defaults to recorder 1.
          If myRecorderIndex = 0 Then
            myRecorderIndex = 1
          End If

          If Not ModGeneral.IsInRange(myRecorderIndex, 1, myMediaEngine.MediaRecorders.NumberDevices) Then
            ___BRDebug.ExitMethod2(DebugMe, "failed, invalid RecorderIndex:" & myRecorderIndex.ToString)
            Return New PerformResult(PerformResult.ResultEnum.BadParameter,
                                     String.Format(MyriadPlayoutCore6.My.Resources.CommandResources.RecorderInvalidRecorderindexColonText, myRecorderIndex))
          End If

          Dim myRecorderX As MediaRecorderAudio = myMediaEngine.MediaRecorders.Devices(myRecorderIndex)

          ' Only the Available status is treated as not recording. Any other status proceeds, and
          ' MediaItem is used without a null check.
          If myRecorderX.Status = MediaRecorderAudio.StatusEnum.Available Then
            ___BRDebug.ExitMethod2(DebugMe, "recorder is not recording")
            Return New PerformResult(PerformResult.ResultEnum.Failed, MyriadPlayoutCore6.My.Resources.CommandResources.RecorderNotRecordingText)
          End If

          ' The title id is set to 0 each time the title text is replaced.
          myRecorderX.MediaItem.ItemTitle = myItemTitle
          myRecorderX.MediaItem.ItemTitleId = 0

          If myArtistName IsNot Nothing Then
            ' The first artist is renamed in place with its id reset to 0, or an artist is added
            ' when the list is empty; other artists are left as they are.
            If myRecorderX.MediaItem.Artists.Count >= 1 Then
              myRecorderX.MediaItem.Artists(0).ArtistName = myArtistName
              myRecorderX.MediaItem.Artists(0).ArtistId = 0
            Else
              myRecorderX.MediaItem.AddArtist(0, myArtistName)
            End If
          End If
          If myDescription IsNot Nothing Then
            myRecorderX.MediaItem.ItemDescription = myDescription
          End If

          ___BRDebug.ExitMethod2(DebugMe, "success")
          Return New PerformResult(PerformResult.ResultEnum.Success)

      End Select
      ' This is reached by verbs that neither Select block handles, including an unparsed verb
      ' whose default value matches no case.
      ___BRDebug.ExitMethod2(DebugMe, "failed, unknown Command verb:" & objectVerb)
      Return New PerformResult(PerformResult.ResultEnum.UnknownCommandVerb, String.Format(MyriadPlayoutCore6.My.Resources.CommandResources.UnknownCommandVerbColon0Text, objectVerb))
    End Function

#End Region 'Private Methods

  End Class
End Namespace
