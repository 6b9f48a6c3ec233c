' Receives text commands over TCP, handles the favourite cue and fire verbs, and waits for a
' player to signal the end of a command. Each batch of received messages is either answered with
' the command list, or joined into one string, run through PerformCommandAsync, and answered with
' the result as JSON to the same client. The favourites handler checks the verb, the parameter
' count, the current set and the favourite index, in that order, before asking the application's
' favourites to cue or fire. WaitForPlayerAsync pairs a temporary ActionEvent handler with a
' semaphore, so the caller resumes once the matching event arrives or its token is cancelled.
Imports System.ComponentModel.DataAnnotations
Imports System.Threading
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6.Commands

Namespace Commands
    Partial Public Class Processor
        Inherits GaldeLio.MyriadPlayoutCore6.Commands.ProcessorBase

#Region "Shared"
        ''' <summary>
        ''' A help request anywhere in the batch wins: the command list is sent and the whole batch
        ''' is dropped, including messages gathered before it. Other messages get a CRLF after each,
        ''' so "a" and "b" become "a\r\nb\r\n". An empty batch still passes an empty string on.
        ''' </summary>
        Private Async Sub _TcpListenerHost_MessageReceived(sender As TCPListenerHost, e As TCPListenerHost.MessagesReceivedEventArgs) Handles _TcpListenerHost.MessagesReceived
            Dim msgString = ""
            For Each message In e.Messages
                Select Case message.ToLower
                    Case "?", "help"
                        Await sender.SendMessageAsync(e.Client.GetStream, ProcessorBase.GetAvailableCommandsText)
                        Return
                    Case Else
                        msgString &= $"{message}{vbCrLf}"
                End Select
            Next
            ' DoTcpCommandAsync is an Async Sub, so this handler returns without waiting for the
            ' command to finish.
            Call DoTcpCommandAsync(sender, msgString, e)
        End Sub

        ''' <summary>
        ''' Runs the combined text as one command from the TCP source and replies on the client's
        ''' stream with the serialized PerformResult.
        ''' </summary>
        Private Async Sub DoTcpCommandAsync(sender As TCPListenerHost, combinedMessageString As String, e As TCPListenerHost.MessagesReceivedEventArgs)
            'do the command
            Dim result = Await PerformCommandAsync(combinedMessageString, "", ProcessorBase.CommandSourceEnum.Tcp, 0)
            'return reply
            Try
                ' Any exception while sending, for example from a client that has gone, is
                ' discarded, so it cannot escape the Async Sub.
                Await sender.SendMessageAsync(e.Client.GetStream, Newtonsoft.Json.JsonConvert.SerializeObject(result))
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Parameters are a player or station index followed by a favourite index. Every return
        ''' path calls ExitMethod2 first, so each EnterMethod2 log has a matching exit.
        ''' </summary>
        Public Overrides Async Function HandleFavouritesCommandAsync(objectVerb As String, parametersArray() As String) As Task(Of GaldeLio.MyriadPlayoutCore6.Commands.PerformResult)
            ___BRDebug.EnterMethod2(DebugMode.Commands, "")
            'check command and parameter count
            If String.IsNullOrWhiteSpace(objectVerb) Then
                ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, no Verb")
                Return New GaldeLio.MyriadPlayoutCore6.Commands.PerformResult(GaldeLio.MyriadPlayoutCore6.Commands.PerformResult.ResultEnum.NoVerb, My.Resources.CommandResources.NoVerbText)
            End If

            'get verb
            Dim verb As ProcessorBase.FavouriteCommandTypeEnum = Nothing
            ' The parse ignores case, so "fire" and "FIRE" both match. Its return value is not
            ' checked: a verb that does not parse leaves verb at the enum's zero value, and the
            ' Select below decides from that.
            [Enum].TryParse(objectVerb, True, verb)
            Dim favourites = My.Application.Favourites

            'needs to have something to play to Fire
            If parametersArray Is Nothing OrElse parametersArray.Count < 1 Then
                ' At least one parameter is needed for every verb. This is checked before the
                ' current set, so a call with no parameters reports missing parameters even when
                ' no set is loaded.
                ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, no parameters")
                Return New GaldeLio.MyriadPlayoutCore6.Commands.PerformResult(GaldeLio.MyriadPlayoutCore6.Commands.PerformResult.ResultEnum.NoParameters, My.Resources.GeneralResources.NoParametersText)
            End If

            'need to have something to play from
            If favourites.CurrentSet Is Nothing Then
                ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, no current Set")
                Return New GaldeLio.MyriadPlayoutCore6.Commands.PerformResult(GaldeLio.MyriadPlayoutCore6.Commands.PerformResult.ResultEnum.NoParameters, My.Resources.CommandResources.NoCurrentFavouritesSetText)
            End If

            'get the player index
            Dim playerIndex = CInt(Val(parametersArray(0)))

            'do work
            Dim favouriteIndex = 0
            Select Case verb
                ' Cue and Fire both need a second parameter, the favourite index, so a single
                ' parameter fails here.
                Case ProcessorBase.FavouriteCommandTypeEnum.Cue, ProcessorBase.FavouriteCommandTypeEnum.Fire
                    If parametersArray.Count <= 1 Then
                        ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, missing parameters")
                        Return New GaldeLio.MyriadPlayoutCore6.Commands.PerformResult(GaldeLio.MyriadPlayoutCore6.Commands.PerformResult.ResultEnum.NoParameters, My.Resources.FavouritesResources.CmdParametersRequiredStationidFavouriteindexText)
                    End If
                    ' Val reads the leading number of the text and CInt rounds half to even: "3"
                    ' gives 3, "2.5" gives 2 and "x" gives 0. Zero then fails the range check,
                    ' because favourite indexes start at 1 and are bounded by the current set's
                    ' list count.
                    favouriteIndex = CInt(Val(parametersArray(1)))
                    If Not ModGeneral.IsInRange(favouriteIndex, 1, favourites.CurrentSet.FavouritesList.Count) Then
                        ___BRDebug.ExitMethod2(DebugMode.Commands, $"failed, invalid favouriteIndex:{favouriteIndex.ToString}")
                        Return New GaldeLio.MyriadPlayoutCore6.Commands.PerformResult(GaldeLio.MyriadPlayoutCore6.Commands.PerformResult.ResultEnum.ParameterOutOfRange, String.Format(My.Resources.CommandResources.PlayerInvalidPlayerIndexColonText, favouriteIndex))
                    End If
                    If verb = ProcessorBase.FavouriteCommandTypeEnum.Fire Then
                        ' A returned object means the favourite fired; Nothing is reported as
                        ' CommandFailed. ConfigureAwait(False) lets the rest of this method resume
                        ' on a thread-pool thread.
                        Dim mp = Await favourites.FireFavouriteByIndexAsync(favouriteIndex).ConfigureAwait(False)
                        If mp IsNot Nothing Then
                            ___BRDebug.ExitMethod2(DebugMode.Commands, "success")
                            Return New GaldeLio.MyriadPlayoutCore6.Commands.PerformResult()
                        Else
                            ___BRDebug.ExitMethod2(DebugMode.Commands, "failed")
                            Return New GaldeLio.MyriadPlayoutCore6.Commands.PerformResult(GaldeLio.MyriadPlayoutCore6.Commands.PerformResult.ResultEnum.CommandFailed, My.Resources.CommandResources.PlayerFailedToPlayText)
                        End If
                    Else  'Cue
                        ' Works like Fire but calls CueFavouriteByIndexAsync with True as its
                        ' second argument; only a non-null result counts as success.
                        Dim mp = Await favourites.CueFavouriteByIndexAsync(favouriteIndex, True).ConfigureAwait(False)
                        If mp IsNot Nothing Then
                            ___BRDebug.ExitMethod2(DebugMode.Commands, "success")
                            Return New GaldeLio.MyriadPlayoutCore6.Commands.PerformResult()
                        Else
                            ___BRDebug.ExitMethod2(DebugMode.Commands, "failed")
                            Return New GaldeLio.MyriadPlayoutCore6.Commands.PerformResult(GaldeLio.MyriadPlayoutCore6.Commands.PerformResult.ResultEnum.CommandFailed, My.Resources.CommandResources.PlayerFailedToPlayText)
                        End If
                    End If

                ' Reached for any parsed verb other than Cue or Fire. It is also reached for a
                ' verb that did not parse, unless the enum's zero value is Cue or Fire.
                Case Else
                    ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, unknown command")
                    Return New GaldeLio.MyriadPlayoutCore6.Commands.PerformResult(GaldeLio.MyriadPlayoutCore6.Commands.PerformResult.ResultEnum.CommandVerbUnknown, String.Format(My.Resources.CommandResources.InvalidVerbColonText, objectVerb))

            End Select

        End Function

        ''' <summary>
        ''' Completes once the player raises the action that GetEndTypeFromCommandType maps
        ''' commandType to, or when cts is cancelled. It returns at once if player is Nothing or
        ''' holds media other than playingMediaId.
        ''' </summary>
        Private Async Function WaitForPlayerAsync(commandType As GaldeLio.MyriadPlayoutCore6.Commands.ProcessorBase.PlayersCommandTypeEnum, player As MediaPlayerBase, playingMediaId As Integer, cts As CancellationTokenSource) As Task
            'fire event could be triggered on another threadpool thread.
            If player IsNot Nothing AndAlso player.MediaId = playingMediaId Then
                ' The count starts at zero, so WaitAsync blocks until the handler releases it.
                Dim playSemaphore As New SemaphoreSlim(0)
                Dim handler = Sub(sender As MediaPlayerBase, e As MediaPlayerState.PlayerEventArgs)
                                  Select Case e.ActionEventType
                                      ' The end type is computed again for every event the player
                                      ' raises, and any other action is ignored.
                                      Case GetEndTypeFromCommandType(commandType)
                                          Debug.WriteLine($"Player:{sender.Name}, action {e.ActionEventType.ToString}")
                                          playSemaphore.Release()
                                  End Select
                              End Sub
                AddHandler player.ActionEvent, handler
                ' Checked again because the media may have changed before the handler was
                ' attached. A player that has already started (its play raised before the wait
                ' began) has nothing left to wait for.
                If player.MediaId.Equals(playingMediaId) AndAlso player.State.Status <> Nothing AndAlso
                   Not (GetEndTypeFromCommandType(commandType) = MediaPlayerState.PlayerEventArgs.ActionEnum.ePlaying AndAlso player.State.IsPlaying) Then
                    Try
                        ' cts is only read here, so it must not be Nothing when a wait happens.
                        ' Cancellation and any other exception end the wait silently.
                        Await playSemaphore.WaitAsync(cts.Token)
                    Catch ex As OperationCanceledException
                        'task was canceled
                    Catch ex As Exception
                    End Try
                End If
                ' This runs on every path that attached the handler, because all exceptions are
                ' caught above, so the handler never stays attached to the player.
                RemoveHandler player.ActionEvent, handler
            End If
        End Function

#End Region

    End Class
End Namespace
