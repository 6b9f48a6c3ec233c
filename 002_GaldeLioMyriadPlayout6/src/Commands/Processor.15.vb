' Turns a text mixer command (a verb plus string parameters) into calls on the application's mixer
' interface and wraps the outcome in a PerformResult. The verb is parsed case-insensitively into
' MixerCommandTypeEnum and dispatched through one Select Case. Read verbs return the mixer's
' Boolean or Double value in the result, and write verbs return only a success or failure status.
' Player and processor numbers are converted to integers, while console channel identifiers are
' passed on as the raw first parameter. Missing, unparsable or unknown input ends early with a
' verb_* status, and mixer-side failures end with execute_failed.
Imports System.Linq.Expressions
Imports GaldeLio.Common6
Imports GaldeLio.Multimedia6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Commands
Imports GaldeLio.MyriadPlayout6.My.Resources

Namespace Commands


    Partial Public Class Processor
        Inherits ProcessorBase

        ''' <summary>
        ''' Checks the verb and that a mixer is configured, then parses the verb and runs one mixer
        ''' read or write for it. Parameter checks come first in each branch, so a short or Nothing
        ''' parametersArray never reaches the mixer. Every mixer failure is reported as
        ''' execute_failed with the mixer's message. Only some branches are awaited, so some calls
        ''' complete synchronously inside this Task.
        ''' </summary>
        Public Overrides Async Function HandleMixerCommandAsync(objectVerb As String, parametersArray() As String) As Task(Of PerformResult)

            ___BRDebug.EnterMethod2(DebugMode.Commands, "")

#Disable Warning BC42030 ' Variable 'BooleanResult' is passed by reference before it has been assigned a value. A null reference exception could result at runtime.
#Disable Warning BC42030 ' Variable 'BooleanResult' is passed by reference before it has been assigned a value. A null reference exception could result at runtime.

#Disable Warning BC42030 ' Variable 'DoubleResult' is passed by reference before it has been assigned a value. A null reference exception could result at runtime.

            ' Stays at the enum's zero value when the verb cannot be parsed, because of the
            ' assignment before TryParse and TryParse's own failure behaviour.
            Dim mixerVerb As ProcessorBase.MixerCommandTypeEnum
            Dim booleanParameter As Boolean
            Dim integerParameter As Integer
            ' Holds the first parameter for write verbs, and integerParameter holds it for read
            ' verbs; both are converted the same way with Val.
            Dim processorIndex As Integer
            Dim newState As Boolean
            Dim newFaderPosition As Double

            ' Shared by the Boolean reads and by every write, including the fader writes, which
            ' report success or failure as a BooleanResult rather than a DoubleResult.
            Dim BooleanResult As BooleanResult
            Dim DoubleResult As DoubleResult

            ' A Nothing, empty or whitespace-only verb is rejected before the mixer is checked, so
            ' it reports verb_missing even when no mixer is configured.
            If String.IsNullOrWhiteSpace(objectVerb) Then
                Await Task.CompletedTask
                ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, no Verb")
                Return New PerformResult(PerformResult.ResultEnum.verb_missing, CommandResources.NoVerbText)
            End If

            ' No mixer configured gives verb_invalid, not execute_failed, and no verb parsing is
            ' attempted.
            If My.Application.MixerInterface Is Nothing Then
                ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, no Mixer configured in application settings")
                Return New PerformResult(PerformResult.ResultEnum.verb_invalid, CommandResources.MixerNoMixerInterfaceText)
            End If

            mixerVerb = 0 'to suppress code analysis warning

            ' The Boolean return value is ignored. An unknown name leaves mixerVerb at the zero
            ' value. A numeric string such as "3" also parses, to the member with value 3 or to an
            ' undefined value.
            [Enum].TryParse(objectVerb, True, mixerVerb)

            Dim _mixerInterface As MyriadPlayoutCore6.MixerInterface = My.Application.MixerInterface


            ' Verbs are grouped by the number and kind of parameters they need, and each group
            ' checks its own parameter count before it calls the mixer.
            Select Case mixerVerb

                ' Takes no parameters, so parametersArray may be Nothing here.
                Case ProcessorBase.MixerCommandTypeEnum.read_mic_onstate

                    BooleanResult = _mixerInterface.ReadIsMicLive()

                    ' Read results are judged as failed by a non-empty fail or exception message;
                    ' a Nothing message compares equal to "" in VB, so it counts as success.
                    If BooleanResult.FailOrExceptionMessage() > "" Then
                        ___BRDebug.ExitMethod2(DebugMode.Commands, "failed: " & BooleanResult?.FailOrExceptionMessage)
                        ' Appending "" turns a Nothing message into an empty string for the
                        ' PerformResult.
                        Return New PerformResult(PerformResult.ResultEnum.execute_failed, BooleanResult?.FailOrExceptionMessage & "")
                    End If

                    ' The Boolean read value travels back as the third argument of PerformResult.
                    Return New PerformResult(PerformResult.ResultEnum.execute_success, "", BooleanResult.Result)

                ' These four reads need one parameter, a player or channel number, that selects
                ' the Myriad or console channel.
                Case ProcessorBase.MixerCommandTypeEnum.read_console_onstate, ProcessorBase.MixerCommandTypeEnum.read_console_pflstate,
                    ProcessorBase.MixerCommandTypeEnum.read_myriad_pflstate, ProcessorBase.MixerCommandTypeEnum.read_myriad_onstate

                    If parametersArray Is Nothing OrElse parametersArray.Count < 1 Then
                        ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, no parameters")
                        Return New PerformResult(PerformResult.ResultEnum.verb_parameters_missing, CommandResources.NoParametersRequirePlayernumberText)
                    End If

                    ' Val reads the leading numeric part of the text and ignores the rest, so "3"
                    ' and "3abc" both give 3 and "abc" gives 0. CInt then rounds to even, so "2.5"
                    ' gives 2, and a value outside the Integer range makes CInt throw
                    ' OverflowException.
                    integerParameter = CInt(Val(parametersArray(0)))

                    Select Case mixerVerb

                        Case ProcessorBase.MixerCommandTypeEnum.read_myriad_onstate

                            BooleanResult = _mixerInterface.ReadMyriadChannelOnOff(integerParameter)

                        Case ProcessorBase.MixerCommandTypeEnum.read_myriad_pflstate

                            BooleanResult = _mixerInterface.ReadMyriadChannelPFL(integerParameter)

                        Case ProcessorBase.MixerCommandTypeEnum.read_console_onstate

                            BooleanResult = _mixerInterface.ReadMicChannelOnOff(integerParameter)
                        Case ProcessorBase.MixerCommandTypeEnum.read_console_pflstate

                            BooleanResult = _mixerInterface.ReadMicChannelPFL(integerParameter)

                        Case Else

                            ' Builds a failed result carrying UnknownCommandText, which the
                            ' message check below turns into execute_failed.
                            BooleanResult = New BooleanResult With {.FailMessage = CommandResources.UnknownCommandText}
                    End Select

                    ' Same message-based failure test as the mic read, applied to whichever of the
                    ' four reads ran.
                    If BooleanResult.FailOrExceptionMessage() > "" Then
                        ___BRDebug.ExitMethod2(DebugMode.Commands, "failed: " & BooleanResult?.FailOrExceptionMessage)
                        Return New PerformResult(PerformResult.ResultEnum.execute_failed, BooleanResult?.FailOrExceptionMessage & "")
                    End If

                    ___BRDebug.ExitMethod2(DebugMode.Commands, "result: " & BooleanResult.Result.ToString())

                    Return New PerformResult(PerformResult.ResultEnum.execute_success, "", BooleanResult.Result)

                ' These four writes need a number and a new state, for example "2" and "true".
                Case ProcessorBase.MixerCommandTypeEnum.write_console_onstate, ProcessorBase.MixerCommandTypeEnum.write_console_pflstate,
                    ProcessorBase.MixerCommandTypeEnum.write_myriad_pflstate, ProcessorBase.MixerCommandTypeEnum.write_myriad_onstate


                    If parametersArray Is Nothing OrElse parametersArray.Count < 2 Then
                        ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, no parameters")
                        Return New PerformResult(PerformResult.ResultEnum.verb_parameters_missing, CommandResources.NoParametersRequireChannelidentifierNewstateText)
                    End If

                    ' Converted with Val and CInt exactly like the read number, so non-numeric
                    ' text selects index 0.
                    processorIndex = CInt(Val(parametersArray(0)))

                    ' Boolean.TryParse accepts only "true" or "false" in any letter case, with
                    ' surrounding whitespace; "1", "on" or "yes" fall through to
                    ' verb_parameters_invalid.
                    If Boolean.TryParse(parametersArray(1), newState) Then

                        Select Case mixerVerb

                            Case ProcessorBase.MixerCommandTypeEnum.write_myriad_pflstate

                                BooleanResult = Await _mixerInterface.WriteMyriadChannelPFLAsync(processorIndex, newState)

                            Case ProcessorBase.MixerCommandTypeEnum.write_console_pflstate

                                BooleanResult = Await _mixerInterface.WriteMicChannelPFLAsync(processorIndex, newState)

                            Case ProcessorBase.MixerCommandTypeEnum.write_console_onstate

                                BooleanResult = Await _mixerInterface.WriteMicChannelOnOffAsync(processorIndex, newState)

                            Case ProcessorBase.MixerCommandTypeEnum.write_myriad_onstate

                                BooleanResult = Await _mixerInterface.WriteMyriadChannelOnOffAsync(processorIndex, newState)

                            Case Else

                                BooleanResult = New BooleanResult With {.FailMessage = CommandResources.UnknownCommandText}

                        End Select

                        ' Write results are judged by IsSuccess rather than by the message text
                        ' that the reads test.
                        If Not BooleanResult.IsSuccess Then
                            ___BRDebug.ExitMethod2(DebugMode.Commands, "failed: " & BooleanResult?.FailOrExceptionMessage)
                            Return New PerformResult(PerformResult.ResultEnum.execute_failed, BooleanResult?.FailOrExceptionMessage & "")
                        End If

                        ' A successful write returns only the status, with no value.
                        Return New PerformResult(PerformResult.ResultEnum.execute_success)

                    Else

                        ' Reached when the second parameter is not a Boolean; the count was
                        ' already checked, so this reports an invalid value rather than a missing
                        ' one.
                        ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, no parameters")
                        Return New PerformResult(PerformResult.ResultEnum.verb_parameters_invalid, CommandResources.InvalidParameterNewstateMustBeTrueOrFalseText)

                    End If

                ' Fader reads take one player number and return a Double, so they use DoubleResult
                ' instead of BooleanResult.
                Case ProcessorBase.MixerCommandTypeEnum.read_myriad_faderpos, ProcessorBase.MixerCommandTypeEnum.read_console_faderpos

                    If parametersArray Is Nothing OrElse parametersArray.Count < 1 Then
                        ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, no parameters")
                        Return New PerformResult(PerformResult.ResultEnum.verb_parameters_missing, CommandResources.NoParametersRequirePlayernumberText)
                    End If

                    ' Same Val and CInt conversion as the Boolean reads, with the same rounding
                    ' and overflow behaviour.
                    integerParameter = CInt(Val(parametersArray(0)))

                    Select Case mixerVerb

                        Case ProcessorBase.MixerCommandTypeEnum.read_myriad_faderpos

                            DoubleResult = _mixerInterface.ReadMyriadChannelFaderPosition(integerParameter)

                        Case ProcessorBase.MixerCommandTypeEnum.read_console_faderpos

                            DoubleResult = _mixerInterface.ReadMicChannelFaderPosition(integerParameter)

                        Case Else

                            ' Fallback failure so that the message check below reports
                            ' execute_failed.
                            DoubleResult = New DoubleResult With {.FailMessage = CommandResources.UnknownCommandText}

                    End Select

                    ' Same message-based failure test as the Boolean reads, applied to the Double
                    ' result.
                    If DoubleResult.FailOrExceptionMessage() > "" Then
                        ___BRDebug.ExitMethod2(DebugMode.Commands, "failed: " & DoubleResult?.FailOrExceptionMessage)
                        Return New PerformResult(PerformResult.ResultEnum.execute_failed, DoubleResult?.FailOrExceptionMessage & "")
                    End If

                    ___BRDebug.ExitMethod2(DebugMode.Commands, "result: " & DoubleResult.Result.ToString())

                    ' The fader position travels back as the PerformResult value.
                    Return New PerformResult(PerformResult.ResultEnum.execute_success, "", DoubleResult.Result)

                ' Fader writes take a number and a Double position, and they reuse BooleanResult
                ' for their outcome.
                Case ProcessorBase.MixerCommandTypeEnum.write_myriad_faderpos, ProcessorBase.MixerCommandTypeEnum.write_console_faderpos

                    If parametersArray Is Nothing OrElse parametersArray.Count < 2 Then
                        ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, no parameters")
                        Return New PerformResult(PerformResult.ResultEnum.verb_parameters_missing, CommandResources.NoParametersRequirePlayernumberNewstateText)
                    End If

                    processorIndex = CInt(Val(parametersArray(0)))

                    ' Double.TryParse uses the current culture, so whether "0.5" or "0,5" parses
                    ' depends on the machine's regional settings; text that is not a number goes
                    ' to the invalid branch.
                    If Double.TryParse(parametersArray(1), newFaderPosition) Then

                        Select Case mixerVerb

                            Case ProcessorBase.MixerCommandTypeEnum.write_console_faderpos

                                BooleanResult = Await _mixerInterface.WriteMicChannelFaderPositionAsync(processorIndex, newFaderPosition)

                            Case ProcessorBase.MixerCommandTypeEnum.write_myriad_faderpos

                                BooleanResult = Await _mixerInterface.WriteMyriadChannelFaderPositionAsync(processorIndex, newFaderPosition)

                            Case Else

                                BooleanResult = New BooleanResult With {.FailMessage = CommandResources.UnknownCommandText}

                        End Select

                        ' Judged by IsSuccess, like the other writes.
                        If Not BooleanResult.IsSuccess Then
                            ___BRDebug.ExitMethod2(DebugMode.Commands, "failed: " & BooleanResult?.FailOrExceptionMessage)
                            Return New PerformResult(PerformResult.ResultEnum.execute_failed, BooleanResult?.FailOrExceptionMessage & "")
                        End If

                        Return New PerformResult(PerformResult.ResultEnum.execute_success)

                    Else

                        ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, no parameters")
                        Return New PerformResult(PerformResult.ResultEnum.verb_parameters_invalid, CommandResources.InvalidParameterNewstateMustBeTrueOrFalseText)

                    End If

                ' Console channel verbs pass the first parameter as text without numeric
                ' conversion, so how the identifier is read is up to the mixer interface.
                Case ProcessorBase.MixerCommandTypeEnum.read_console_channelonstate

                    If parametersArray Is Nothing OrElse parametersArray.Count < 1 Then
                        ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, no parameters")
                        Return New PerformResult(PerformResult.ResultEnum.verb_parameters_missing, CommandResources.NoParametersRequireChannelidentifierText)
                    End If

                    ' Read synchronously; a failure shows up as a non-empty message, tested next.
                    BooleanResult = _mixerInterface.ReadConsoleChannelOnOff(parametersArray(0))

                    If BooleanResult.FailOrExceptionMessage() > "" Then
                        ___BRDebug.ExitMethod2(DebugMode.Commands, "failed: " & BooleanResult?.FailOrExceptionMessage)
                        Return New PerformResult(PerformResult.ResultEnum.execute_failed, BooleanResult?.FailOrExceptionMessage & "")
                    End If

                    ' Logs the Boolean before returning it as the result value.
                    ___BRDebug.ExitMethod2(DebugMode.Commands, "result: " & BooleanResult.Result.ToString())

                    Return New PerformResult(PerformResult.ResultEnum.execute_success, "", BooleanResult.Result)

                ' Needs the channel identifier and a "true" or "false" state.
                Case ProcessorBase.MixerCommandTypeEnum.write_console_channelonstate

                    If parametersArray Is Nothing OrElse parametersArray.Count < 2 Then
                        ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, no parameters")
                        Return New PerformResult(PerformResult.ResultEnum.verb_parameters_missing, CommandResources.NoParametersRequireChannelidentifierNewstateText)
                    End If

                    If Boolean.TryParse(parametersArray(1), booleanParameter) Then

                        ' This write is called synchronously, unlike the console channel PFL write
                        ' below, which is awaited.
                        BooleanResult = _mixerInterface.WriteConsoleChannelOnOff(parametersArray(0), booleanParameter)

                        ' Judged by IsSuccess, like the other writes.
                        If Not BooleanResult.IsSuccess Then
                            ___BRDebug.ExitMethod2(DebugMode.Commands, "failed: " & BooleanResult?.FailOrExceptionMessage)
                            Return New PerformResult(PerformResult.ResultEnum.execute_failed, BooleanResult?.FailOrExceptionMessage & "")
                        End If

                        Return New PerformResult(PerformResult.ResultEnum.execute_success)

                    Else

                        ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, no parameters")
                        Return New PerformResult(PerformResult.ResultEnum.verb_parameters_invalid, CommandResources.InvalidParameterNewstateMustBeTrueOrFalseText)

                    End If

                ' Same shape as the channel on/off read, but for the PFL state.
                Case ProcessorBase.MixerCommandTypeEnum.read_console_channelpflstate

                    If parametersArray Is Nothing OrElse parametersArray.Count < 1 Then
                        ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, no parameters")
                        Return New PerformResult(PerformResult.ResultEnum.verb_parameters_missing, CommandResources.NoParametersRequireChannelidentifierText)
                    End If

                    ' Identifier passed as raw text, as in the other channel verbs.
                    BooleanResult = _mixerInterface.ReadConsoleChannelPFL(parametersArray(0))

                    If BooleanResult.FailOrExceptionMessage() > "" Then
                        ___BRDebug.ExitMethod2(DebugMode.Commands, "failed: " & BooleanResult?.FailOrExceptionMessage)
                        Return New PerformResult(PerformResult.ResultEnum.execute_failed, BooleanResult?.FailOrExceptionMessage & "")
                    End If

                    ___BRDebug.ExitMethod2(DebugMode.Commands, "result: " & BooleanResult.Result.ToString())

                    Return New PerformResult(PerformResult.ResultEnum.execute_success, "", BooleanResult.Result)

                ' Needs the channel identifier and a "true" or "false" PFL state.
                Case ProcessorBase.MixerCommandTypeEnum.write_console_channelpflstate

                    If parametersArray Is Nothing OrElse parametersArray.Count < 2 Then
                        ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, no parameters")
                        Return New PerformResult(PerformResult.ResultEnum.verb_parameters_missing, CommandResources.NoParametersRequireChannelidentifierNewstateText)
                    End If

                    If Boolean.TryParse(parametersArray(1), booleanParameter) Then

                        ' Awaited, so the method returns only after the mixer interface's task
                        ' completes.
                        BooleanResult = Await _mixerInterface.WriteConsoleChannelPFLAsync(parametersArray(0), booleanParameter)

                        If Not BooleanResult.IsSuccess Then
                            ___BRDebug.ExitMethod2(DebugMode.Commands, "failed: " & BooleanResult?.FailOrExceptionMessage)
                            Return New PerformResult(PerformResult.ResultEnum.execute_failed, BooleanResult?.FailOrExceptionMessage & "")
                        End If

                        Return New PerformResult(PerformResult.ResultEnum.execute_success)

                    Else

                        ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, no parameters")
                        Return New PerformResult(PerformResult.ResultEnum.verb_parameters_invalid, CommandResources.InvalidParameterNewstateMustBeTrueOrFalseText)

                    End If

                ' Returns the channel's fader position as a Double through DoubleResult.
                Case ProcessorBase.MixerCommandTypeEnum.read_console_channelfaderpos

                    If parametersArray Is Nothing OrElse parametersArray.Count < 1 Then
                        ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, no parameters")
                        Return New PerformResult(PerformResult.ResultEnum.verb_parameters_missing, CommandResources.NoParametersRequireChannelidentifierText)
                    End If

                    ' Identifier passed as raw text; the Double comes back in DoubleResult.Result.
                    DoubleResult = _mixerInterface.ReadConsoleChannelFaderPosition(parametersArray(0))

                    If DoubleResult.FailOrExceptionMessage() > "" Then
                        ___BRDebug.ExitMethod2(DebugMode.Commands, "failed: " & DoubleResult?.FailOrExceptionMessage)
                        Return New PerformResult(PerformResult.ResultEnum.execute_failed, DoubleResult?.FailOrExceptionMessage & "")
                    End If

                    ___BRDebug.ExitMethod2(DebugMode.Commands, "result: " & DoubleResult.Result.ToString())

                    Return New PerformResult(PerformResult.ResultEnum.execute_success, "", DoubleResult.Result)

                ' Needs the channel identifier and a position that Double.TryParse accepts in the
                ' current culture.
                Case ProcessorBase.MixerCommandTypeEnum.write_console_channelfaderpos

                    If parametersArray Is Nothing OrElse parametersArray.Count < 2 Then
                        ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, no parameters")
                        Return New PerformResult(PerformResult.ResultEnum.verb_parameters_missing, CommandResources.NoParametersRequireChannelidentifierNewstateText)
                    End If

                    ' Uses the same culture-dependent Double parsing as the player fader writes.
                    If Double.TryParse(parametersArray(1), newFaderPosition) Then

                        ' Called synchronously; its BooleanResult is judged by IsSuccess.
                        BooleanResult = _mixerInterface.WriteConsoleChannelFaderPosition(parametersArray(0), newFaderPosition)

                        If Not BooleanResult.IsSuccess Then
                            ___BRDebug.ExitMethod2(DebugMode.Commands, "failed: " & BooleanResult?.FailOrExceptionMessage)
                            Return New PerformResult(PerformResult.ResultEnum.execute_failed, BooleanResult?.FailOrExceptionMessage & "")
                        End If

                        Return New PerformResult(PerformResult.ResultEnum.execute_success)

                    Else

                        ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, no parameters")
                        Return New PerformResult(PerformResult.ResultEnum.verb_parameters_invalid, CommandResources.InvalidParameterNewstateMustBeTrueOrFalseText)

                    End If

                ' Reached by any verb whose parsed value matches none of the cases above. A verb
                ' that fails to parse lands here only if the enum's zero value is not one of the
                ' handled members.
                Case Else

                    ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, unknown command")
                    ' Reports the caller's original verb text, not the parsed enum value, in the
                    ' verb_invalid message.
                    Return New PerformResult(PerformResult.ResultEnum.verb_invalid, String.Format(CommandResources.InvalidVerbColonText, objectVerb))

            End Select

        End Function


    End Class


End Namespace
