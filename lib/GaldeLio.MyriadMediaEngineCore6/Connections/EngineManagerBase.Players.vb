Imports GaldeLio.Common6
Imports GaldeLio.MyriadMediaEngineCore6.MediaPlayerState.PlayerEventArgs

Namespace GaldeLio.MyriadMediaEngineCore6.Connections.SignalR
    ''' <summary>
    ''' The hub's player calls, as the gRPC service has them for a remote engine: each finds its
    ''' player through GetMyMediaPlayer.
    ''' </summary>
    Partial Public MustInherit Class EngineManagerBase(Of TCallback As Class)
        ''' <summary>The state of each player the hub serves, by reference from 1.</summary>
        Public Function GetPlayersState() As ObjectResult(Of List(Of MediaPlayerSummaryState))
            ' Not logged in gives a Nothing list with the localised message, before any player is
            ' looked up.
            If Not IsAuthenticated() Then Return New ObjectResult(Of List(Of MediaPlayerSummaryState))(Nothing, Localisation.My.Resources.GeneralResources.NotLoggedInText)
            Dim states As New List(Of MediaPlayerSummaryState)
            ' Probes references 1, 2, 3 and so on until GetMyMediaPlayer returns Nothing, so a gap
            ' ends the list: players 1, 2 and 4 give two states.
            Dim player = GetMyMediaPlayer(1)
            While player IsNot Nothing
                states.Add(New MediaPlayerSummaryState(player))
                ' Each pass adds one state, so Count + 1 is the next reference to try.
                player = GetMyMediaPlayer(states.Count + 1)
            End While
            Return New ObjectResult(Of List(Of MediaPlayerSummaryState))(states)
        End Function

        Public Function CueItem(playerReference As Integer, mediaItem As MediaItem, itemParams As MediaPlayerBase.ItemParams) As Task(Of BooleanResult)
            Return OnPlayerAsync(playerReference, Function(player)
                                                      ' Validation runs inside the work, after the login
                                                      ' check and the player lookup, so any exception it
                                                      ' throws is caught by OnPlayerAsync and comes back
                                                      ' as the result's message.
                                                      MediaEngCoreShared.ValidateReceivedMediaItem(mediaItem)
                                                      Return player.CueItemAsync(mediaItem, itemParams)
                                                  End Function)
        End Function

        Public Function CueList(playerReference As Integer, mediaList As MediaList, itemParams As MediaPlayerBase.ItemParams) As Task(Of BooleanResult)
            Return OnPlayerAsync(playerReference, Function(player)
                                                      ' The same pattern as CueItem, for a whole list.
                                                      MediaEngCoreShared.ValidateReceivedMediaList(mediaList)
                                                      Return player.CueListAsync(mediaList, itemParams)
                                                  End Function)
        End Function

        Public Function Play(playerReference As Integer, source As ActionSourceEnum) As Task(Of BooleanResult)
            ' Play, Pause and Close pass the caller's source through, and the player's own Boolean
            ' becomes the result's value.
            Return OnPlayerAsync(playerReference, Function(player) player.PlayAsync(source))
        End Function

        Public Function Pause(playerReference As Integer, source As ActionSourceEnum) As Task(Of BooleanResult)
            Return OnPlayerAsync(playerReference, Function(player) player.PauseAsync(source))
        End Function

        Public Function Close(playerReference As Integer, source As ActionSourceEnum) As Task(Of BooleanResult)
            Return OnPlayerAsync(playerReference, Function(player) player.CloseAsync(source))
        End Function

        Public Function SetCurrentVolume(playerReference As Integer, volume As Single) As Task(Of BooleanResult)
            Return OnPlayerAsync(playerReference, Function(player)
                                                      ' Set synchronously; once the player is found, the
                                                      ' result is True unless setting the property throws.
                                                      player.CurrentVolume = volume
                                                      Return Task.FromResult(True)
                                                  End Function)
        End Function

        Public Function Fade(playerReference As Integer, start As TimeSpan, duration As TimeSpan, notifyVolume As Boolean, reason As MediaPlayerState.VolumeChangeReasonEnum) As Task(Of BooleanResult)
            ' Fade passes the notifyVolume flag, and FadeTo below passes a target volume; both
            ' take the start, duration and reason unchanged.
            Return OnPlayerAsync(playerReference, Function(player) player.FadeAsync(start, duration, notifyVolume, reason))
        End Function

        Public Function FadeTo(playerReference As Integer, start As TimeSpan, duration As TimeSpan, toVolume As Single, reason As MediaPlayerState.VolumeChangeReasonEnum) As Task(Of BooleanResult)
            Return OnPlayerAsync(playerReference, Function(player) player.FadeToAsync(start, duration, toVolume, reason))
        End Function

        Public Function Mute(playerReference As Integer, duration As TimeSpan) As Task(Of BooleanResult)
            ' Mute and UnMute only forward the duration to the player's output calls.
            Return OnPlayerAsync(playerReference, Function(player) player.MuteOutputAsync(duration))
        End Function

        Public Function UnMute(playerReference As Integer, duration As TimeSpan) As Task(Of BooleanResult)
            Return OnPlayerAsync(playerReference, Function(player) player.UnMuteOutputAsync(duration))
        End Function

        Public Function ReCue(playerReference As Integer, source As ActionSourceEnum) As Task(Of BooleanResult)
            Return OnPlayerAsync(playerReference, Function(player) player.ReCueAsync(source))
        End Function

        Public Function SeekPosition(playerReference As Integer, position As TimeSpan, source As ActionSourceEnum) As Task(Of BooleanResult)
            ' The four seek calls forward position or percent unchanged; nothing here checks their
            ' range.
            Return OnPlayerAsync(playerReference, Function(player) player.SeekPositionAsync(position, source))
        End Function

        Public Function SeekActualPosition(playerReference As Integer, position As TimeSpan, source As ActionSourceEnum) As Task(Of BooleanResult)
            Return OnPlayerAsync(playerReference, Function(player) player.SeekActualPositionAsync(position, source))
        End Function

        Public Function SeekPercent(playerReference As Integer, percent As Double, source As ActionSourceEnum) As Task(Of BooleanResult)
            Return OnPlayerAsync(playerReference, Function(player) player.SeekPercentAsync(percent, source))
        End Function

        Public Function SeekActualPercent(playerReference As Integer, percent As Double, source As ActionSourceEnum) As Task(Of BooleanResult)
            Return OnPlayerAsync(playerReference, Function(player) player.SeekActualPercentAsync(percent, source))
        End Function

        ''' <summary>Runs the call on the player; not logged in, no such player or a failure comes back as the result's message.</summary>
        Private Async Function OnPlayerAsync(playerReference As Integer, work As Func(Of MediaPlayerBase, Task(Of Boolean))) As Task(Of BooleanResult)
            ' Checked on every call, before the lookup, so a client that is not logged in learns
            ' nothing about which players exist.
            If Not IsAuthenticated() Then Return New BooleanResult(False, Localisation.My.Resources.GeneralResources.NotLoggedInText)
            Dim player = GetMyMediaPlayer(playerReference)
            If player Is Nothing Then Return New BooleanResult(False, My.Resources.MediaEngineResources.PlayerNotFoundText)
            Try
                ' The Await sits inside the Try, so both an exception thrown while building the
                ' task and a faulted task become a False result.
                Return New BooleanResult(Await work(player))
            Catch ex As Exception
                ' ReportError's return value becomes the message, which names the player
                ' reference.
                Return New BooleanResult(False, ReportError($"processing the call to player {playerReference}", ex, True))
            End Try
        End Function
    End Class
End Namespace
