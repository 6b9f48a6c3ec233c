' Routes text commands into the playout processor and reports their results. A line read from a
' serial port is handed to PerformCommandAsync, and the reply is written back to the same port as
' one JSON line. Hardware verbs are parsed here into reads, sets and timed pulses of a line
' addressed by two numbers, all carried out through the application's HardwareManager. General
' commands and media-item commands both run on a thread-pool task, and an unsuccessful result is
' also posted to the directory as an event before it is returned.
Imports Newtonsoft.Json
Imports GaldeLio.Common6
Imports GaldeLio.Directory6
Imports GaldeLio.HardCoreClient6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayout6.My.Resources
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Commands
Imports GaldeLio.MyriadPlayoutCore6.Hardware

Namespace Commands
    Partial Public Class Processor
        Inherits ProcessorBase

        ''' <summary>
        ''' Runs a line received on a serial port as a command tagged as coming from a node with
        ''' reference 0, then answers on the same port with the serialized PerformResult. As an
        ''' Async Sub it cannot be awaited, so the caller does not wait for the reply. Only the
        ''' write sits inside the Try, and an exception from it is caught without a reply being
        ''' sent.
        ''' </summary>
        Private Async Sub DoSerialCommandAsync(sender As IO.Ports.SerialPort, combinedMessageString As String)
            Dim commandResult = Await Me.PerformCommandAsync(combinedMessageString, "", ProcessorBase.CommandSourceEnum.Node, 0)
            Try
                sender.WriteLine(JsonConvert.SerializeObject(commandResult))
            Catch ex As Exception

            End Try
        End Sub

#Region "Overrides"

        ''' <summary>
        ''' Carries out one hardware verb with its string parameters and returns a PerformResult,
        ''' logging the outcome on each exit path. The parameter count is checked for each verb
        ''' before any parameter is read. A hardware success maps to MapToReceiver, while a false or
        ''' Unknown answer from the manager maps to Unknown.
        ''' </summary>
        Public Overrides Async Function HandleHardwareCommandAsync(objectVerb As String, parametersArray() As String) As Task(Of PerformResult)
            Const FUNCTION_NAME As String = "HandleHardwareCommandAsync"
            Const NO_PARAMETERS_RESULT_MESSAGE As String = "no parameters"

            Dim vDebugMode As DebugMode = DebugMode.Debug
            ___BRDebug.EnterMethod2(vDebugMode, "", FUNCTION_NAME _
                                , "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Commands\HardwareCommands.vb", 16)
            ' A null, empty or whitespace-only verb is rejected before any parsing.
            If String.IsNullOrWhiteSpace(objectVerb) Then
                ___BRDebug.ExitMethod2(DebugMode.Debug, "failed, no Verb", FUNCTION_NAME _
                                , "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Commands\HardwareCommands.vb", 19)
                Return New PerformResult(PerformResult.ResultEnum.NoVerb, CommandResources.NoVerbText)
            End If

            Dim commandValue As New HardwareCommandTypeEnum()
            ' The verb is matched case-insensitively, so "sethardwareline" selects
            ' SetHardwareLine. The Boolean from TryParse is ignored; when parsing fails,
            ' commandValue is set to the enum's default value, and that value decides which branch
            ' runs.
            [Enum].TryParse(objectVerb, True, commandValue)

            Dim pManager As HardwareManager = My.Application.HardwareManager

            Select Case commandValue
                Case HardwareCommandTypeEnum.GetHardwareLine
                    ' At least two parameters are needed, the device and line numbers; any extra
                    ' parameters are ignored.
                    If parametersArray Is Nothing OrElse parametersArray.Count < 2 Then
                        ___BRDebug.ExitMethod2(DebugMode.Debug, "failed, " & NO_PARAMETERS_RESULT_MESSAGE, FUNCTION_NAME _
                                , "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Commands\HardwareCommands.vb", 35)
                        Return New PerformResult(PerformResult.ResultEnum.NoParameters, CommandResources.NoParametersRequireDevicenumberLinenumberText)
                    End If
                    ' Val reads the leading numeric part of each string, so "3" gives 3, "3x"
                    ' gives 3 and "x" gives 0, and bad input raises no error.
                    Dim hwAddress As New HardwareManager.LineAddress(Val(parametersArray(0)), Val(parametersArray(1)))
                    Dim hwState As HardCoreClient6.HardwareLineStateEnum = Await pManager.GetHardwareLineStateAsync(hwAddress)
                    ___BRDebug.ExitMethod2(DebugMode.Debug, "result: " & hwState.ToString(), FUNCTION_NAME _
                                , "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Commands\HardwareCommands.vb", 42)
                    ' A known state is returned as its name in the result value. An Unknown state
                    ' from the manager is treated as a failed read with an empty message.
                    Return New PerformResult(If(hwState <> HardCoreClient6.HardwareLineStateEnum.Unknown, PerformResult.ResultEnum.MapToReceiver, PerformResult.ResultEnum.Unknown), "", hwState.ToString)
                Case HardwareCommandTypeEnum.SetHardwareLine
                    If parametersArray Is Nothing OrElse parametersArray.Count < 3 Then
                        ___BRDebug.ExitMethod2(DebugMode.Debug, "failed, " & NO_PARAMETERS_RESULT_MESSAGE, FUNCTION_NAME _
                                , "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Commands\HardwareCommands.vb", 48)
                        Return New PerformResult(PerformResult.ResultEnum.NoParameters, CommandResources.NoParametersRequireDevicenumberLinenumberLinestateText)
                    End If
                    Dim hwAddress As New HardwareManager.LineAddress(Val(parametersArray(0)), Val(parametersArray(1)))
                    Dim hwState As HardCoreClient6.HardwareLineStateEnum = HardwareLineStateEnum.Unknown

                    ' The state name is matched case-insensitively, and Enum.TryParse also accepts
                    ' a digit string such as "1" as that numeric value.
                    If Not [Enum].TryParse(parametersArray(2), True, hwState) Then
                        ___BRDebug.ExitMethod2(DebugMode.Debug, "failed, invalid state: " & parametersArray(2), FUNCTION_NAME _
                                , "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Commands\HardwareCommands.vb", 56)
                        ' Invalid state text gets a reply message with the string from
                        ' ProcessorBase.GetValidHWLineStatesString formatted into it.
                        Return New PerformResult(PerformResult.ResultEnum.NoParameters, String.Format(CommandResources.InvalidHardwareLineStateValidValuesAreColonText, ProcessorBase.GetValidHWLineStatesString()))
                    End If
                    ' The set is given a one-second TimeSpan, and the Boolean from the manager is
                    ' its only success signal.
                    Dim result As Boolean = Await pManager.SetHardwareLineAsync(hwAddress, hwState, TimeSpan.FromSeconds(1))
                    ___BRDebug.ExitMethod2(DebugMode.Debug, "result: " & result.ToString(), FUNCTION_NAME _
                                , "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Commands\HardwareCommands.vb", 62)
                    Return New PerformResult(If(result, PerformResult.ResultEnum.MapToReceiver, PerformResult.ResultEnum.Unknown))
                Case HardwareCommandTypeEnum.PulseHardwareLine
                    If parametersArray Is Nothing OrElse parametersArray.Count < 3 Then
                        ___BRDebug.ExitMethod2(DebugMode.Debug, "failed, " & NO_PARAMETERS_RESULT_MESSAGE, FUNCTION_NAME _
                                , "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Commands\HardwareCommands.vb", 67)
                        Return New PerformResult(PerformResult.ResultEnum.NoParameters, CommandResources.NoParametersRequireDevicenumberLinenumberDurationText)
                    End If
                    Dim hwAddress As New HardwareManager.LineAddress(Val(parametersArray(0)), Val(parametersArray(1)))
                    ' Either TryParse call overwrites this starting value of 1.
                    Dim pulseDuration As Single = 1
                    ' The duration is in seconds. The invariant format is tried first, so "0.5"
                    ' gives a 500 ms pulse on any host; otherwise the current culture is used.
                    If Not Single.TryParse(parametersArray(2), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, pulseDuration) AndAlso Not Single.TryParse(parametersArray(2), pulseDuration) Then
                        ___BRDebug.ExitMethod2(DebugMode.Debug, "failed, invalid duration: " & parametersArray(2), FUNCTION_NAME _
                                , "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Commands\HardwareCommands.vb", 75)
                        Return New PerformResult(PerformResult.ResultEnum.NoParameters, CommandResources.InvalidHardwarePulseDurationText)
                    End If
                    ' A zero or negative duration is clamped to 0.001 s, so "0" or "-2" becomes a
                    ' 1 ms pulse and the manager never receives a non-positive TimeSpan.
                    If pulseDuration <= 0 Then
                        pulseDuration = 0.001
                    End If
                    ' A pulse is sent as the Pulse line state with the duration as its TimeSpan;
                    ' for example, "0.5" arrives here as TimeSpan.FromSeconds(0.5), which is 500
                    ' ms.
                    Dim result As Boolean = Await pManager.SetHardwareLineAsync(hwAddress, HardCoreClient6.HardwareLineStateEnum.Pulse, TimeSpan.FromSeconds(pulseDuration))
                    ___BRDebug.ExitMethod2(DebugMode.Debug, "result: " & result.ToString(), FUNCTION_NAME _
                                , "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Commands\HardwareCommands.vb", 82)
                    Return New PerformResult(If(result, PerformResult.ResultEnum.MapToReceiver, PerformResult.ResultEnum.Unknown))
                Case Else
                    ___BRDebug.ExitMethod2(DebugMode.Debug, "failed, unknown command", FUNCTION_NAME _
                                , "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Commands\HardwareCommands.vb", 87)
                    ' Any value not matched by the cases above ends up here, and the original verb
                    ' text is echoed in the message.
                    Return New PerformResult(PerformResult.ResultEnum.UnknownCommand, String.Format(CommandResources.InvalidVerbColonText, objectVerb))

            End Select
        End Function

        ''' <summary>
        ''' Runs a text command through PerformCommand, waits until it has completed, and returns
        ''' its final PerformResult. A failure is also reported to the directory as an event.
        ''' </summary>
        Public Overrides Async Function PerformCommandAsync(commandText As String, commandCaption As String, source As CommandSourceEnum, sourceReference As Integer) As Task(Of PerformResult)
            Const FUNCTION_NAME As String = "PerformCommandAsync"

            Dim vDebugMode As DebugMode = DebugMode.Trace
            ___BRDebug.EnterMethod2(vDebugMode, String.Format("commandText: {0}, commandCaption:{1}, source:{2}, sourceReference:{3} ", If(commandText, ""), If(commandCaption, ""), source.ToString(), sourceReference.ToString), FUNCTION_NAME _
                                , "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Commands\Processor.vb", 482)
            Dim vDebugString As String

            vDebugString = "Creating command task"
            ___BRDebug.Append(vDebugString, DebugMode.Trace, DebugIndent.None)
            ' PerformCommand starts the command; Task.Run keeps even that start off the caller's
            ' thread, and the result comes once the command has completed.
            Dim t As PerformResult = Await Task.Run(Function()
                                                        ' The lambda returns the task from
                                                        ' WaitUntilCompletedAsync, which Task.Run unwraps,
                                                        ' so t receives the completed command's result and
                                                        ' not a task.
                                                        Return PerformCommand(commandText, commandCaption, source, sourceReference).WaitUntilCompletedAsync()
                                                    End Function)


            ' On failure an event carrying the result message, or an empty string if there is
            ' none, is added. The call is not awaited, and the ?. skips it when My.Application is
            ' Nothing.
            If Not t.IsSuccess Then
                My.Application?.AddEventToDirectoryAsync(New EventItem(2001, 91, If(t.ResultMessage, "")))
            End If
            ___BRDebug.ExitMethod2(DebugMode.Trace, "Result:" & t.ToString(), FUNCTION_NAME _
                 , "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Commands\Processor.vb", 506)
            Return t
        End Function


#End Region

#Region "Overrides"

        ''' <summary>
        ''' Follows the same pattern as PerformCommandAsync, but passes a MediaItem to the base
        ''' implementation in place of command text.
        ''' </summary>
        Public Overrides Async Function PerformMediaItemCommandAsync(item As MediaItem, source As CommandSourceEnum, sourceReference As Int32) As Task(Of PerformResult)
            Const FUNCTION_NAME As String = "PerformMediaItemCommandAsync"

            Dim vDebugMode As DebugMode = DebugMode.Trace
            ___BRDebug.EnterMethod2(vDebugMode, String.Format("commandText: {0}, source:{1}, sourceReference:{2} ", If(item?.ToString(), ""), source.ToString(), sourceReference.ToString), FUNCTION_NAME _
                                , "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Commands\Processor.vb", 602)
            Dim vDebugString As String

            vDebugString = "Creating command task"
            ___BRDebug.Append(vDebugString, DebugMode.Trace, DebugIndent.None)
            Dim t As PerformResult = Await Task.Run(Async Function()
                                                        ' The base method is started on a thread-pool
                                                        ' thread, and awaiting it inside the async lambda
                                                        ' gives the PerformResult directly.
                                                        Return Await MyBase.PerformMediaItemCommandAsync(item, source, sourceReference)
                                                    End Function)

            If Not t.IsSuccess Then
                ' The event text combines the item's summary with the result message. For an item
                ' that is Nothing, ?. yields Nothing, which String.Format writes as an empty
                ' string.
                My.Application?.AddEventToDirectoryAsync(New EventItem(2001, 91, String.Format(PlayoutStringResources.ValueFailedColonText, item?.Summary, t.ResultMessage)))
            End If

            ___BRDebug.ExitMethod2(DebugMode.Trace, "Result:" & t.ToString(), FUNCTION_NAME _
                         , "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Commands\Processor.vb", 628)
            Return t

        End Function

#End Region


    End Class
End Namespace
