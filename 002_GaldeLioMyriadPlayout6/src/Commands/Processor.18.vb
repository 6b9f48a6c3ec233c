' Runs text commands that play, cue or dump a station's network split groups and split breaks. The
' method checks the verb, resolves the station from the first parameter, and requires an open
' station whose split manager is connected. It then sends the verb to the matching split manager
' call and turns that call's Boolean result into a PerformResult. Every return path is preceded by
' one Debug.ExitMethod that pairs with the Debug.EnterMethod at entry. Break times come from the
' second parameter, are treated as local time when they carry no zone, and are passed to the split
' manager in UTC.
Imports System.Threading.Tasks

Imports GaldeLio.MyriadPlayoutCore6.Splits

Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayout6.My.Resources
Imports GaldeLio.MyriadPlayoutCore6.Commands

Namespace Commands

  Partial Public Class Processor
    Inherits ProcessorBase

    ''' <summary>
    ''' parametersArray(0) is the station ID for every verb. parametersArray(1) is a split group ID
    ''' for the group verbs and a break date-time for the verbs ending in BreakId and for
    ''' DumpSplitBreak. The remaining verbs need only the station ID.
    ''' </summary>
    Public Overrides Async Function HandleSplitsCommandAsync(objectVerb As String, parametersArray() As String) As Task(Of PerformResult)
      Debug.EnterMethod()

      If String.IsNullOrWhiteSpace(objectVerb) Then
        Debug.ExitMethod("failed, no Verb")
        Return New PerformResult(PerformResult.ResultEnum.NoVerb, CommandResources.NoVerbText)
      Else
        Dim objectVerbEnum As SplitsCommandTypeEnum
        ' The parse ignores case and its return value is not checked. When parsing fails,
        ' objectVerbEnum holds the enum's zero value, so an unknown verb reaches Case Else only if
        ' that value is not one of the handled members. A numeric string parses to that number
        ' whether or not a member has it.
        [Enum].TryParse(objectVerb, True, objectVerbEnum)

        ' An empty array passes an empty string, so a missing station ID goes through the same
        ' negative-ID path as an invalid or closed station.
        Dim stationId = GetStationId(If(parametersArray.Count = 0, "", parametersArray(0)), True)
        If stationId < 0 Then
          Debug.ExitMethod("failed, no station ID or station not open")
          Return New PerformResult(PerformResult.ResultEnum.StationNotOpen, CommandResources.StationIdNotValidOrStationNotOpenText)
        Else
          Dim activeStationInfo As ActiveStationInfo = Nothing
          ' A station ID that GetStationId accepts must also be a key in the shared ActiveStations
          ' dictionary, or the command fails here with a different message than the one above.
          If Not My.Application.ActiveStations.TryGetValue(stationId, activeStationInfo) Then
            Debug.ExitMethod("failed, station not open")
            Return New PerformResult(PerformResult.ResultEnum.StationNotOpen, DatabaseResources.StationNotOpenText)
          ElseIf activeStationInfo?.SplitManager Is Nothing Then
            Debug.ExitMethod("failed, station does not have a Network Controller")
            Return New PerformResult(PerformResult.ResultEnum.Failure, CommandResources.SplitStationDoesNotHaveNetworkControllerText)
          Else
            Dim splitManager = activeStationInfo.SplitManager
            ' Every verb, including the dump-all verbs, needs a connected split manager, so no
            ' command reaches the Select while the connection is down.
            If Not splitManager.IsConnected Then
              Debug.ExitMethod("failed, does not have control of Myriad Network")
              Return New PerformResult(PerformResult.ResultEnum.Failure, CommandResources.SplitDoesNotHaveControlMyriadNetworkText)
            Else
              ' Verbs that target a group or a break require at least two parameters, while the
              ' station-wide verbs need only the station ID that was already resolved above.
              Select Case objectVerbEnum

                Case SplitsCommandTypeEnum.PlaySplit
                  If (parametersArray Is Nothing) OrElse (parametersArray.Count() < 2) Then
                    Debug.ExitMethod("failed, not enough params")
                    Return New PerformResult(PerformResult.ResultEnum.ParametersRequired, CommandResources.ParametersRequiredStationIdGroupIdText)
                  Else
                    ' Val reads the leading numeric part of the text, so "12abc" gives 12 and
                    ' "abc" gives 0, and CInt then rounds, so "7.6" gives 8. Any non-numeric group
                    ' ID therefore becomes group 0 rather than an error. The request is stamped
                    ' with the current UTC time.
                    Dim splitGroupActionEventArgs As New SplitGroupActionEventArgs(-1, SplitGroupActionEventArgs.ActionTypeEnum.Play, CInt(Val(parametersArray(1))), 0, Date.UtcNow)
                    Dim result = Await splitManager.PlaySplitGroupAsync(splitGroupActionEventArgs)
                    Debug.ExitMethod($"result: {result.ToString}")
                    ' Only success or failure is reported back; the Boolean from the split manager
                    ' carries no message text.
                    Return New PerformResult(If(result, PerformResult.ResultEnum.Success, PerformResult.ResultEnum.Failure))
                  End If

                Case SplitsCommandTypeEnum.CueSplit
                  If (parametersArray Is Nothing) OrElse (parametersArray.Count() < 2) Then
                    Debug.ExitMethod("failed, not enough params")
                    Return New PerformResult(PerformResult.ResultEnum.ParametersRequired, CommandResources.ParametersRequiredStationIdGroupIdText)
                  Else
                    ' This is the same as PlaySplit except for the Cue action type and the cue
                    ' call.
                    Dim splitGroupActionEventArgs As New SplitGroupActionEventArgs(-1, SplitGroupActionEventArgs.ActionTypeEnum.Cue, CInt(Val(parametersArray(1))), 0, Date.UtcNow)
                    Dim result = Await splitManager.CueSplitGroupAsync(splitGroupActionEventArgs)
                    Debug.ExitMethod($"result: {result.ToString}")
                    Return New PerformResult(If(result, PerformResult.ResultEnum.Success, PerformResult.ResultEnum.Failure))
                  End If

                Case SplitsCommandTypeEnum.DumpSplit
                  If (parametersArray Is Nothing) OrElse (parametersArray.Count() < 2) Then
                    Debug.ExitMethod("failed, not enough params")
                    Return New PerformResult(PerformResult.ResultEnum.ParametersRequired, CommandResources.ParametersRequiredStationIdGroupIdText)
                  Else
                    ' This is the same as PlaySplit except for the Dump action type and the dump
                    ' call.
                    Dim splitGroupActionEventArgs As New SplitGroupActionEventArgs(-1, SplitGroupActionEventArgs.ActionTypeEnum.Dump, CInt(Val(parametersArray(1))), 0, Date.UtcNow)
                    Dim result = Await splitManager.DumpSplitGroupAsync(splitGroupActionEventArgs)
                    Debug.ExitMethod($"result: {result.ToString}")
                    Return New PerformResult(If(result, PerformResult.ResultEnum.Success, PerformResult.ResultEnum.Failure))
                  End If

                Case SplitsCommandTypeEnum.DumpAllSplits
                  If (parametersArray Is Nothing) OrElse (parametersArray.Count() < 1) Then
                    Debug.ExitMethod("failed, not enough params")
                    Return New PerformResult(PerformResult.ResultEnum.ParametersRequired, CommandResources.ParametersRequiredStationIdText)
                  Else
                    ' Only the station ID is used, and it was consumed earlier, so no further
                    ' parameter is read.
                    Dim result = Await splitManager.DumpAllSplitGroupsAsync
                    Debug.ExitMethod($"result: {result.ToString}")
                    Return New PerformResult(If(result, PerformResult.ResultEnum.Success, PerformResult.ResultEnum.Failure))
                  End If

                Case SplitsCommandTypeEnum.PlaySplitBreak
                  If (parametersArray Is Nothing) OrElse (parametersArray.Count() < 1) Then
                    Debug.ExitMethod("failed, not enough params")
                    Return New PerformResult(PerformResult.ResultEnum.ParametersRequired, CommandResources.ParametersRequiredStationIdText)
                  Else
                    ' GetCurrentBreak is called only through the concrete SplitManager type. Any
                    ' other split manager implementation fails with the not-compatible text
                    ' instead of playing a break.
                    Dim networkController As GaldeLio.MyriadPlayoutCore6.Splits.SplitManager = TryCast(splitManager, GaldeLio.MyriadPlayoutCore6.Splits.SplitManager)
                    If networkController IsNot Nothing Then
                      Dim jobStart = networkController.GetCurrentBreak()
                      ' Date.MinValue is the marker for no current break, and it stops the command
                      ' before anything is played.
                      If jobStart = Date.MinValue Then
                        Debug.ExitMethod("failed, no current valid advert break")
                        Return New PerformResult(PerformResult.ResultEnum.StationNotOpen, CommandResources.SplitNoCurrentValidAdvertBreakText)
                      Else
                        ' An Unspecified value is marked Local so that ToUniversalTime converts it
                        ' from local time. For example, 14:00 local in a UTC+1 zone is sent as
                        ' 13:00 UTC, while a value already of Utc kind passes through unchanged.
                        If jobStart.Kind = DateTimeKind.Unspecified Then jobStart = DateTime.SpecifyKind(jobStart, DateTimeKind.Local)
                        Dim result = Await networkController.PlaySplitBreakAsync(jobStart.ToUniversalTime, 0)
                        Debug.ExitMethod($"result: {result.ToString}")
                        Return New PerformResult(If(result, PerformResult.ResultEnum.Success, PerformResult.ResultEnum.Failure))
                      End If
                    Else
                      Debug.ExitMethod("failed, not SplitManager")
                      Return New PerformResult(PerformResult.ResultEnum.StationNotOpen, CommandResources.SplitNotCompatibleWithNetworkSeText)
                    End If

                  End If

                Case SplitsCommandTypeEnum.PlaySplitBreakId
                  If (parametersArray Is Nothing) OrElse (parametersArray.Count() < 2) Then
                    Debug.ExitMethod("failed, not enough params")
                    Return New PerformResult(PerformResult.ResultEnum.ParametersRequired, CommandResources.SplitParametersRequiredStationIdBreakDatetimeText)
                  Else
                    ' ParseDate returning Date.MinValue is treated as unparseable text, and the
                    ' command is rejected without calling the split manager.
                    Dim jobStart = ModGeneral.ParseDate(parametersArray(1))
                    If jobStart = Date.MinValue Then
                      Debug.ExitMethod("failed, not enough params")
                      Return New PerformResult(PerformResult.ResultEnum.StationNotOpen, CommandResources.SplitDateTimeNotValidText)
                    ElseIf jobStart.Kind = DateTimeKind.Unspecified Then
                      jobStart = DateTime.SpecifyKind(jobStart, DateTimeKind.Local)
                    End If
                    ' Unlike PlaySplitBreak, this verb needs no cast, because the break time is
                    ' supplied by the caller rather than looked up from the current break.
                    Dim result = Await splitManager.PlaySplitBreakAsync(jobStart.ToUniversalTime, 0)
                    Debug.ExitMethod($"result: {result.ToString}")
                    Return New PerformResult(If(result, PerformResult.ResultEnum.Success, PerformResult.ResultEnum.Failure))
                  End If

                Case SplitsCommandTypeEnum.CueSplitBreakId
                  If (parametersArray Is Nothing) OrElse (parametersArray.Count() < 2) Then
                    Debug.ExitMethod("failed, not enough params")
                    Return New PerformResult(PerformResult.ResultEnum.ParametersRequired, CommandResources.SplitParametersRequiredStationIdBreakDatetimeText)
                  Else
                    Dim jobStart = ModGeneral.ParseDate(parametersArray(1))
                    If jobStart = Date.MinValue Then
                      Debug.ExitMethod("failed, not enough params")
                      Return New PerformResult(PerformResult.ResultEnum.StationNotOpen, CommandResources.SplitDateTimeNotValidText)
                    ElseIf jobStart.Kind = DateTimeKind.Unspecified Then
                      jobStart = DateTime.SpecifyKind(jobStart, DateTimeKind.Local)
                    End If
                    ' The parsing and time conversion match PlaySplitBreakId; only the split
                    ' manager call differs, cueing the break instead of playing it.
                    Dim result = Await splitManager.CueSplitBreakAsync(jobStart.ToUniversalTime, 0)
                    Debug.ExitMethod($"result: {result.ToString}")
                    Return New PerformResult(If(result, PerformResult.ResultEnum.Success, PerformResult.ResultEnum.Failure))
                  End If

                Case SplitsCommandTypeEnum.DumpAllSplitBreaks
                  If (parametersArray Is Nothing) OrElse (parametersArray.Count() < 1) Then
                    Debug.ExitMethod("failed, not enough params")
                    Return New PerformResult(PerformResult.ResultEnum.ParametersRequired, CommandResources.ParametersRequiredStationIdText)
                  Else
                    ' This call dumps every break for the station and reads no parameter beyond
                    ' the station ID.
                    Dim result = Await splitManager.DumpAllSplitBreaksAsync
                    Debug.ExitMethod($"result: {result.ToString}")
                    Return New PerformResult(If(result, PerformResult.ResultEnum.Success, PerformResult.ResultEnum.Failure))
                  End If

                Case SplitsCommandTypeEnum.DumpSplitBreak
                  If (parametersArray Is Nothing) OrElse (parametersArray.Count() < 2) Then
                    Debug.ExitMethod("failed, not enough params")
                    Return New PerformResult(PerformResult.ResultEnum.ParametersRequired, CommandResources.ParametersRequiredStationIdBreakDateText)
                  Else
                    ' The break date-time is parsed and normalised exactly as for the play and cue
                    ' break verbs before the dump call.
                    Dim jobStart = ModGeneral.ParseDate(parametersArray(1))
                    If jobStart = Date.MinValue Then
                      Debug.ExitMethod("failed, not enough params")
                      Return New PerformResult(PerformResult.ResultEnum.StationNotOpen, CommandResources.SplitDateTimeNotValidText)
                    ElseIf jobStart.Kind = DateTimeKind.Unspecified Then
                      jobStart = DateTime.SpecifyKind(jobStart, DateTimeKind.Local)
                    End If
                    Dim result = Await splitManager.DumpSplitBreakAsync(jobStart.ToUniversalTime, 0)
                    Debug.ExitMethod($"result: {result.ToString}")
                    Return New PerformResult(If(result, PerformResult.ResultEnum.Success, PerformResult.ResultEnum.Failure))
                  End If

                Case Else
                  Debug.ExitMethod("failed, unknown command")
                  ' The verb text the caller sent, not the parsed enum value, is inserted into the
                  ' message, so the caller sees exactly what was rejected.
                  Return New PerformResult(PerformResult.ResultEnum.InvalidVerb, String.Format(CommandResources.InvalidVerbColonText, objectVerb))

              End Select

            End If

          End If

        End If

      End If

    End Function

  End Class

End Namespace
