' Handles media engine player and recorder events, routes tile edit requests, shuts down a media
' engine and drives play and pause from the user interface for the Application class. Player
' events either quick-play a database item named by a position notification or move a multi-item
' media entry on to its next related item and store that choice. Recorder events reserve a
' personal media id before saving a recording, delete items, or pass finished recordings on.
' Shutdown stops the players and detaches the play log handler before it writes the remaining
' logs. It clears the shared gRPC callback host and the MediaEngine property only when the engine
' passed in is the current one.
Imports System.ComponentModel

Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.Common6
Imports GaldeLio.HardCoreClient6
Imports GaldeLio.Publishing6
Imports GaldeLio.MyriadMediaEditor6.UI
Imports GaldeLio.MyriadDirectory6

Imports System.Threading.Tasks

Partial Public Class Application
    Inherits System.Windows.Application

    Implements IAppCallback, INotifyPropertyChanged

    ''' <summary>
    ''' Being an Async Sub, the raiser of this event does not wait for the database write that
    ''' follows an ended multi-item play.
    ''' </summary>
    Private Async Sub HandleMediaEngineActionEvent(sender As MediaEngine, player As MediaPlayerBase, e As MediaPlayerState.PlayerEventArgs)

        If player Is Nothing Then Exit Sub
        If e Is Nothing Then Exit Sub

        Select Case e.Action

            Case MediaPlayerState.PlayerEventArgs.ActionEnum.OnPositionNotification
                ' NewValue2 carries the media id to play, so a value of zero or less is ignored
                ' and nothing is read.
                If e.NewValue2 > 0 Then
                    ___BRDebug.Append(String.Format("MediaEngine.ActionEvent:PositionNotification '{0}'", e.NewValue2), DebugMode.Automatic, DebugIndent.None)
                    Dim item As MediaItem = _MyriadDatabase.Media.ReadItem(Convert.ToInt32(e.NewValue2), True)
                    If item IsNot Nothing Then
                        ' The item is quick-played on the same engine that raised the event,
                        ' tagged with PositionNotification as its source.
                        QuickPlayMediaItemAsync(sender, New QuickPlayParams(sender, item, QuickPlayMediaModeEnum.Normal, MediaEngCoreShared.PlayMediaSourceEnum.PositionNotification, PlayerOrderSettings.ItemTypesEnum.Undefined), True)
                    End If
                End If

            Case MediaPlayerState.PlayerEventArgs.ActionEnum.OnPlayEnded
                If e.MediaItem IsNot Nothing AndAlso e.MediaItem.ContentType = MediaItem.ContentTypeEnum.Multiple Then
                    Dim mi As MediaItem = e.MediaItem
                    ' Wraps to the first related item after the last. With related ids [10,20,30]
                    ' and the player on 30, IndexOf gives 2, so ix is 3, which equals the count
                    ' and resets to 0. An IndexOf result of -1 also yields 0.
                    Dim ix As Integer = mi.RelatedMediaItems.IndexOf(player.MediaId) + 1
                    If ix >= mi.RelatedMediaItems.Count Then ix = 0
                    mi.SelectedRelatedMediaItemIndex = ix
                    ' Timing is refreshed from the newly selected related item before the index is
                    ' stored.
                    mi.UpdateTimingFromRelated()
                    Await MyriadDatabase.Media.WriteMediaListItemNextToPlayAsync(mi.MediaId, mi.SelectedRelatedMediaItemIndex).ConfigureAwait(False)
                End If

        End Select

    End Sub

    Private Async Sub _MediaEngine_RecorderActionEvent(ByVal sender As MediaEngine, ByVal recorderDevice As MediaDeviceBase, ByVal e As MediaRecorderAudio.RecorderEventArgs) Handles _MediaEngine.RecorderActionEvent

        ' Only audio recorders are handled, and events from any other device are ignored.
        If Not TypeOf recorderDevice Is MediaRecorderAudio Then Exit Sub

        Select Case e.Action
            Case MediaRecorderAudio.RecorderEventArgs.ActionEnum.Stopped
                ' The second argument is True whenever the stop did not come from the recorder UI.
                Dim mid As Integer = MyriadDatabase.Media.FindFirstAvailablePersonalMediaId(_CurrentUser, e.ActionSource <> MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.RecorderUI)
                If mid > 0 Then
                    Dim param As New DesktopAppShared.RecordMediaItemParams With {
                        .ActionSource = e.ActionSource
                    }
                    Await DesktopAppShared.RecordMediaItemAsync(mid, param)
                Else
                    ' With no free personal id, nothing is recorded and the event is marked
                    ' handled.
                    e.Handled = True
                End If
            Case MediaRecorderAudio.RecorderEventArgs.ActionEnum.Deleted
                If e.MediaItem Is Nothing Then Exit Select
                ' The returned task is not awaited, so the handler returns while the deletion
                ' continues.
                MyriadDatabase.Media.DeleteItemAsync(e.MediaItem.MediaId, Nothing, SuppressApplicationMessageBoxes)
            Case MediaRecorderAudio.RecorderEventArgs.ActionEnum.Recorded
                MediaItemRecorded(e.MediaItem)
        End Select

    End Sub

#Region "SubForm Fragments"


    Public Async Sub EditItem(sender As Object, editArgs As IViewTileEditable.EditItemEventArgs) Implements IAppCallback.EditItem

        ' Station rule elements need their station info loaded before editing, and every other
        ' edit goes to the shared handler.
        If TypeOf editArgs Is IViewTileEditable.EditScheduleElementEventArgs Then
            Dim ea As IViewTileEditable.EditScheduleElementEventArgs = editArgs
            Dim scheduleElement As Schedule.IScheduleElement = ea.SchedulerElement
            If TypeOf scheduleElement Is Schedule.Rules.StationRules Then
                Dim rule As Schedule.Rules.StationRules = scheduleElement
                If rule IsNot Nothing Then
                    Dim stationInfo As StationInfo = Await _MyriadDatabase.ReadStationInfoAsync(rule.StationId, False)
                    StationManagement.EditStationRulesAsync(sender, stationInfo, ea.SchedulerElement)
                End If
            End If
        Else
            ' TryCast passes Nothing when the sender does not implement IViewTileEditable.
            DesktopAppShared.EditItemEventHandler(TryCast(sender, IViewTileEditable), editArgs)
        End If

    End Sub

#End Region

    Public Async Function TerminateMediaEngineAsync(engine As MediaEngine) As Task Implements IAppCallback.TerminateMediaEngineAsync
        '=[Begin Function]=========================================================================
        Const thisMethod As String = "TerminateMediaEngineAsync"
        '==========================================================================================
        ___BRDebug.EnterMethod2(DebugMode.Automatic, "", thisMethod, "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\ApplicationEngineShared.vb", 4290)
        '==========================================================================================

        If engine Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Automatic, "no mediaengine to unload", thisMethod, "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\ApplicationEngineShared.vb", 4293)
            Exit Function
        End If

        ' Players are stopped and the handler is removed first, so no new play logs arrive during
        ' or after the final write.
        Await engine.TerminatePlayersAsync()
        RemoveHandler engine.NewPlayLogsAvailableEvent, AddressOf NewPlayLogsAvailableEvent

        Await WritePlayLogsToDatabaseAsync(engine)

        ' Reference comparison: only the engine currently held by the application owns the
        ' callback server and the MediaEngine property.
        If engine Is MediaEngine Then

            If _SharedCallbackHostGrpcServer IsNot Nothing Then
                Await _SharedCallbackHostGrpcServer.ShutdownAsync
                _SharedCallbackHostGrpcServer = Nothing
            End If

            MediaEngine = Nothing

        End If

        '==========================================================================================
        ___BRDebug.ExitMethod2(DebugMode.Automatic, "", thisMethod, "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\ApplicationEngineShared.vb", 4319)
        '=[End Function]===========================================================================

    End Function

    Private Async Sub MediaPlayerPlayPauseToggle(player As MediaPlayerBase)

        If player Is Nothing OrElse player.State Is Nothing Then Exit Sub
        With player
            With player.State
                ' Toggling is refused for empty, zero-length, unborn or zero-status players.
                If .MediaItem Is Nothing OrElse Not .MediaItem.HasLength OrElse .Status = MediaPlayerState.StatusEnum.IsUnborn OrElse .Status = MediaPlayerState.StatusEnum.Zero Then Exit Sub
            End With
            If player.State.IsPlaying AndAlso player.State.HasActiveLoop Then
                ' While a loop is playing, the toggle completes the loop instead of pausing. The
                ' jump-to-end flag is passed through unchanged.
                Await player.CompleteActiveLoopAsync(If(player.State.ActiveLoopHasJumpToEnd, True, False))
            Else
                Await player.PlayPauseAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.UserInterface)
            End If
        End With

    End Sub

    Private Async Sub MediaPlayerPlay(player As MediaPlayerBase)

        If player IsNot Nothing AndAlso player.State IsNot Nothing Then
            Dim state As MediaPlayerState = player.State
            ' Unlike the toggle, plain play is also refused when the player reports
            ' OutOfSyncError.
            If state.MediaItem Is Nothing OrElse Not state.MediaItem.HasLength OrElse state.Status = MediaPlayerState.StatusEnum.IsUnborn OrElse state.Status = MediaPlayerState.StatusEnum.Zero OrElse state.Status = MediaPlayerState.StatusEnum.OutOfSyncError Then Exit Sub
            Await player.PlayAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.UserInterface)
        End If

    End Sub

End Class
