' Turns a hardware line event into an action inside the playout application. The assignment's type
' picks a branch, and the assignment is cast to the matching control class. The branches cover the
' media view transport, layout selection, a media item by ID, a player by index, the first audio
' recorder, log in and out, scripted commands, and releasing loops. Player and recorder calls are
' tagged as hardware input. Nothing runs unless the line turned on, or the assignment asks to act
' when the line clears.
Imports System.Windows.Threading
Imports System.ComponentModel
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.MediaPlayerState
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Hardware
Imports GaldeLio.Common6.ModGeneral
Imports GaldeLio.MyriadDatabaseCore6.Models
Imports GaldeLio.HardCoreClient6.Model
Imports GaldeLio.Common6
Imports GaldeLio.MyriadPlayoutCore6.Commands

Partial Public Class Application
    Inherits System.Windows.Application
    Implements IAppCallback
    Implements INotifyPropertyChanged 'To handle changes the User object upon login


    ''' <summary>
    ''' Async Sub means the caller cannot await this method. isOn is true when the line becomes
    ''' active and false when it clears. triggerOnClear lets a clear event run the same branches.
    ''' Only the Preview and CommandProcessor actions read isOn themselves, so every other action
    ''' does the same thing on press and on release. sourceReference is only used by the command
    ''' processor branch, which converts it with CInt, so it must hold a whole number.
    ''' </summary>
    Private Async Sub ProcessHwLineAssignmentEventAsync(assignment As LineAssignmentBase, isOn As Boolean, triggerOnClear As Boolean, sourceReference As String)
        ' When isOn and triggerOnClear are both false, the event is dropped completely.
        If isOn Or triggerOnClear Then
            Select Case assignment.AssignmentType
                Case HardwareManagerBase.LineAssignmentTypeEnum.MediaView
                    ' Each cast assumes that AssignmentType matches the concrete class. If they
                    ' disagree, CType throws InvalidCastException.
                    Dim viewControl = CType(assignment, MediaViewControl)
                    Dim view = Await DesktopAppShared.GetMediaViewItemAsync()
                    ' Exit Select here leaves the outer Select, because the inner action Select
                    ' has not started yet. With no media view, nothing happens.
                    If view Is Nothing Then Exit Select
                    Select Case viewControl.Action
                        Case MediaViewControl.ActionEnum.Play
                            view.DoPlayPause()
                        Case MediaViewControl.ActionEnum.Hook
                            view.DoPlayHook()
                        Case MediaViewControl.ActionEnum.Stop
                            view.DoStop()
                    End Select
                Case HardwareManagerBase.LineAssignmentTypeEnum.Layout
                    Dim layoutControl = CType(assignment, LayoutControl)
                    ' LayoutIndex counts from one, and SelectLayoutByIndex counts from zero. For
                    ' example, a LayoutIndex of 3 selects layout index 2.
                    LayoutManager.SelectLayoutByIndex(layoutControl.LayoutIndex - 1)
                Case HardwareManagerBase.LineAssignmentTypeEnum.MediaItem
                    Dim itemControl = CType(assignment, MediaItemControl)
                    ' An invalid control is ignored without any error.
                    If Not itemControl.IsValid Then Exit Select
                    ' First the code looks for a player that already holds this media. If one is
                    ' found, the action goes to that player. If none is found, the Else branch
                    ' loads the item from the database instead.
                    Dim mediaPlayer = MediaEngine.MediaPlayers.GetPlayerByMediaId(itemControl.MediaId, 0, MediaPlayerState.StatusEnum.Closing)
                    If mediaPlayer IsNot Nothing Then
                        Select Case itemControl.Action
                            Case MediaItemControl.ActionEnum.Stop
                                Await mediaPlayer.CloseAsync(PlayerEventArgs.ActionSourceEnum.HardwareInput)
                            Case MediaItemControl.ActionEnum.CueFromStart
                                Await mediaPlayer.ReCueAsync(PlayerEventArgs.ActionSourceEnum.HardwareInput)
                            Case MediaItemControl.ActionEnum.Pause
                                Await mediaPlayer.PauseAsync(PlayerEventArgs.ActionSourceEnum.HardwareInput)
                            Case MediaItemControl.ActionEnum.Play
                                Await mediaPlayer.PlayAsync(PlayerEventArgs.ActionSourceEnum.HardwareInput)
                            Case MediaItemControl.ActionEnum.PlayPause
                                Await mediaPlayer.PlayPauseAsync(PlayerEventArgs.ActionSourceEnum.HardwareInput)
                            Case MediaItemControl.ActionEnum.FastForward
                                ' Seeks 5 seconds ahead of the actual played time. For example, a
                                ' player at 1:00 seeks to 1:05.
                                Await mediaPlayer.SeekPositionAsync(mediaPlayer.State.PlayedTimeActual + TimeSpan.FromSeconds(5), PlayerEventArgs.ActionSourceEnum.HardwareInput)
                            Case MediaItemControl.ActionEnum.Rewind
                                ' Seeks 5 seconds back with no clamping here. For example, a
                                ' player at 0:03 is asked to seek to −0:02.
                                Await mediaPlayer.SeekPositionAsync(mediaPlayer.State.PlayedTimeActual - TimeSpan.FromSeconds(5), PlayerEventArgs.ActionSourceEnum.HardwareInput)
                            Case MediaItemControl.ActionEnum.Preview
                                ' Preview follows the line state. It turns on with the press, and
                                ' turns off on release only when triggerOnClear lets the clear
                                ' event through.
                                mediaPlayer.PreviewMode = isOn
                            Case MediaItemControl.ActionEnum.TogglePreview
                                mediaPlayer.PreviewMode = Not mediaPlayer.PreviewMode
                        End Select
                    Else
                        ' With no player holding the media, only Play, PlayPause and CueFromStart
                        ' have any effect. Stop, Pause, seek and preview actions do nothing,
                        ' because no player exists to act on.
                        Select Case itemControl.Action
                            Case MediaItemControl.ActionEnum.Play, MediaItemControl.ActionEnum.PlayPause
                                Dim mediaItem = MyriadDatabase.Media.ReadItem(itemControl.MediaId, True)
                                ' If the media ID is not found in the database, the action is
                                ' skipped.
                                If mediaItem Is Nothing Then Exit Select
                                'Just play media
                                Await QuickPlayMediaItemAsync(mediaItem, New QuickPlayParams(mediaItem, QuickPlayMediaModeEnum.PlayStartOfMediaItem, MediaEngCoreShared.PlayMediaSourceEnum.HardwareInput, PlayerOrderSettings.ItemTypesEnum.NotSet), True)
                            Case MediaItemControl.ActionEnum.CueFromStart
                                Dim mediaItem = MyriadDatabase.Media.ReadItem(itemControl.MediaId, True)
                                If mediaItem Is Nothing Then Exit Select
                                'Cue from start of media
                                Await QuickCueMediaItemAsync(mediaItem, New QuickPlayParams(mediaItem, QuickPlayMediaModeEnum.PlayStartOfMediaItem, MediaEngCoreShared.PlayMediaSourceEnum.HardwareInput, PlayerOrderSettings.ItemTypesEnum.NotSet), True)
                        End Select
                    End If
                Case HardwareManagerBase.LineAssignmentTypeEnum.Player
                    Dim playerControl = CType(assignment, PlayerControl)
                    Dim players = MediaEngine.MediaPlayers
                    ' PlayerIndex counts from one and is checked against the player count. With 4
                    ' players, indexes 1 to 4 are accepted, and 0 or 5 are rejected.
                    If playerControl.PlayerIndex <= 0 Or playerControl.PlayerIndex > players.Players.Count Then Exit Select
                    ' The index is used directly as the key into Players, with no minus one as in
                    ' the layout branch.
                    Dim player = players.Players(playerControl.PlayerIndex)

                    Select Case playerControl.Action
                        Case PlayerControl.ActionEnum.Stop, PlayerControl.ActionEnum.CueoutOpenml
                            ' This Return leaves the whole method. The user preference stops
                            ' hardware from closing media that is playing. Comparing with "= True"
                            ' turns a Nothing anywhere in the ?. chain into false, so a missing
                            ' user or missing preferences allow the close.
                            If CurrentUser?.Preferences?.Players?.PreventRunningMediaBeingClosed = True AndAlso player.State.IsPlaying Then Return
                            Await player.CloseAsync(PlayerEventArgs.ActionSourceEnum.HardwareInput)
                        Case PlayerControl.ActionEnum.CueFromStart
                            Await player.ReCueAsync(PlayerEventArgs.ActionSourceEnum.HardwareInput)
                        Case PlayerControl.ActionEnum.Pause
                            Await player.PauseAsync(PlayerEventArgs.ActionSourceEnum.HardwareInput)
                        Case PlayerControl.ActionEnum.Play, PlayerControl.ActionEnum.PlayOnml
                            ' While a loop is active and playing, Play completes the loop,
                            ' honouring its jump-to-end setting, instead of sending a fresh play.
                            If player.State.IsPlaying AndAlso player.State.HasActiveLoop Then
                                Await player.CompleteActiveLoopAsync(CBool(player.State.ActiveLoopHasJumpToEnd))
                            Else
                                Await player.PlayAsync(PlayerEventArgs.ActionSourceEnum.HardwareInput)
                            End If
                        Case PlayerControl.ActionEnum.PlayPause
                            ' PlayPause follows the same loop rule as Play, so a playing loop is
                            ' released rather than paused.
                            If player.State.IsPlaying AndAlso player.State.HasActiveLoop Then
                                Await player.CompleteActiveLoopAsync(CBool(player.State.ActiveLoopHasJumpToEnd))
                            Else
                                Await player.PlayPauseAsync(PlayerEventArgs.ActionSourceEnum.HardwareInput)
                            End If
                        Case PlayerControl.ActionEnum.FastForward
                            Await player.SeekPositionAsync(player.State.PlayedTimeActual + TimeSpan.FromSeconds(5), PlayerEventArgs.ActionSourceEnum.HardwareInput)
                        Case PlayerControl.ActionEnum.Rewind
                            Await player.SeekPositionAsync(player.State.PlayedTimeActual - TimeSpan.FromSeconds(5), PlayerEventArgs.ActionSourceEnum.HardwareInput)
                        Case PlayerControl.ActionEnum.Preview
                            player.PreviewMode = isOn
                        Case PlayerControl.ActionEnum.TogglePreview, PlayerControl.ActionEnum.TogglePfl
                            player.PreviewMode = Not player.PreviewMode
                        Case PlayerControl.ActionEnum.ShowInPlayPopup
                            ' Opens the preview popup for the player's current media item. A
                            ' player with no media item does nothing.
                            If player.State.MediaItem IsNot Nothing Then My.Application.PreviewMediaItemHandler(Nothing, New IViewTileMediaPreviewSource.PreviewMediaItemEventArgs(-1, player.State.MediaItem.MediaId))
                    End Select
                Case HardwareManagerBase.LineAssignmentTypeEnum.Recorder
                    'Audio recorders
                    Dim recorders = MediaEngine.MediaRecorders
                    Dim recorderControl = CType(assignment, RecorderControl)
                    ' This loop only ever visits recorder 1. IsInRange skips it when no recorder
                    ' devices exist.
                    For recorderIndex = 1 To 1
                        If IsInRange(recorderIndex, 1, recorders.Devices.Count) Then
                            Dim recorder = CType(recorders.Devices(recorderIndex), MediaRecorderAudio)
                            Select Case recorderControl.Action
                                Case RecorderControl.ActionEnum.Record, RecorderControl.ActionEnum.RecPlay
                                    ' Record starts a new recording only when the recorder is
                                    ' idle. It resumes when the source has paused or stopped. In
                                    ' any other status the press is ignored.
                                    If recorder.Status = MediaRecorderAudio.StatusEnum.Idle Then
                                        recorder.RequestRecordItem(Nothing, MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.HardwareInput)
                                    ElseIf recorder.Status = MediaRecorderAudio.StatusEnum.SourcePaused Or recorder.Status = MediaRecorderAudio.StatusEnum.SourceStopped Then
                                        recorder.ResumeRecording(MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.HardwareInput)
                                    End If
                                Case RecorderControl.ActionEnum.Pause
                                    recorder.PauseRecording(MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.HardwareInput)
                                Case RecorderControl.ActionEnum.Resume
                                    recorder.ResumeRecording(MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.HardwareInput)
                                Case RecorderControl.ActionEnum.Abandon
                                    recorder.AbandonRecording(MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.HardwareInput)
                                Case RecorderControl.ActionEnum.SaveStop, RecorderControl.ActionEnum.Cueout
                                    ' A recording is saved only if some time was captured. A
                                    ' zero-length recording is abandoned instead of saved.
                                    If recorder.RecordedTimeActual > TimeSpan.Zero Then
                                        recorder.CloseAndSaveRecording(MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.HardwareInput)
                                    Else
                                        recorder.AbandonRecording(MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.HardwareInput)
                                    End If
                            End Select
                        End If
                    Next
                Case HardwareManagerBase.LineAssignmentTypeEnum.LogControl
                    ' A device's log in and log out keys do what the main menu's do.
                    Select Case CType(assignment, LogControl).Action
                        Case LogControl.ActionEnum.LogIn
                            ' The login prompt is run through the dispatch service. The lambda is
                            ' a Sub, so the task returned by PromptForLoginAsync is not awaited
                            ' here. The Await finishes once the call has started, not when login
                            ' completes.
                            Await DispatchService.InvokeAsync(Sub() PromptForLoginAsync(LoginReasonEnum.MainMenuLogin, Nothing, False))
                        Case LogControl.ActionEnum.LogOut
                            ' Logout is dispatched the same way. The Await only covers starting
                            ' LogoutAsync.
                            Await DispatchService.InvokeAsync(Sub() LogoutAsync(LogoutReasonEnum.MainMenuLogout, False))
                    End Select
                Case HardwareManagerBase.LineAssignmentTypeEnum.CommandProcessor
                    Dim controlToBeProcessed = CType(assignment, CommandProcessorControl)
                    If isOn Then
                        ' VB compares Nothing as equal to "", so this test skips both an empty
                        ' command text and a null one.
                        If controlToBeProcessed.CommandText > "" Then
                            Dim commandText = controlToBeProcessed.CommandText
                            'Send version
                            If Not controlToBeProcessed.UseLegacyCommandFormat Then commandText = $"const SCRIPT_VERSION = 6{vbCrLf}{commandText}"
                            ' The command is reported as coming from the keyboard. sourceReference
                            ' is converted with CInt here, so non-numeric text throws.
                            Await CommandProcessor.PerformCommandAsync(commandText, "", ProcessorBase.CommandSourceEnum.Keyboard, CInt(sourceReference))
                        End If
                    Else
                        ' The cleared command text is only reached on a clear event, and that
                        ' needs triggerOnClear. It follows the same empty-text and version-header
                        ' rules as the press text.
                        If controlToBeProcessed.ClearedCommandText > "" Then
                            Dim commandText = controlToBeProcessed.ClearedCommandText
                            'Send version
                            If Not controlToBeProcessed.UseLegacyCommandFormat Then commandText = $"const SCRIPT_VERSION = 6{vbLf}{commandText}"
                            Await CommandProcessor.PerformCommandAsync(commandText, "", ProcessorBase.CommandSourceEnum.Keyboard, CInt(sourceReference))
                        End If
                    End If
                Case HardwareManagerBase.LineAssignmentTypeEnum.Other
                    Select Case CType(assignment, OtherControl).Action
                        Case OtherControl.ActionEnum.ReleaseLoops
                            ' The null-conditional chain stops the branch when the engine, the
                            ' player collection or its dictionary is not there yet.
                            If My.Application?.MediaEngine?.MediaPlayers?.Players Is Nothing Then Exit Select
                            ' Only players that have content and an active loop are collected.
                            ' ToList takes a snapshot before any loop is released.
                            Dim playersInLoop = (From p In MediaEngine.MediaPlayers.Players.Values Where p.State.HasContent AndAlso p.State.HasActiveLoop).ToList
                            If playersInLoop Is Nothing OrElse playersInLoop.Count = 0 Then Exit Select 'Speed solution
                            For Each p In playersInLoop
                                ' Loops are completed one player at a time, each using its own
                                ' loop's jump-to-end setting. Each completion is awaited before
                                ' the next one starts.
                                Await p.CompleteActiveLoopAsync(p.State.ActiveLoop.JumpToEnd)
                            Next
                    End Select
            End Select
        End If
    End Sub


End Class
