' Keeps a media item's loops, its on-screen markers and the player's cued copy in step as loops
' are added, removed, moved or auditioned, and hands the item to an engine player. Loop edits
' change the media item's timings, refresh its markers, then call CueMediaItemIntoPlayerAsync so
' playback follows the change. After an edit, the nudge commands are told to re-check whether they
' can run. Each handler is an Async Sub, so its caller does not wait for the re-cue and gets no
' exception back from it. SendToPlayer chooses a player in a fixed order: the one passed in, then
' one already cued with the same media id, then a free player for the item's content and item
' type.
Option Explicit On
Option Strict On

Imports System.ComponentModel
Imports System.Collections.Specialized
Imports System.Windows.Controls
Imports Prism
Imports Prism.Commands
Imports Prism.Events
Imports GaldeLio.Common6.UI
Imports GaldeLio.MyriadAXWrappers.ConcentEditPointAX
Imports GaldeLio.MyriadAXWrappers.LiveAudioEditor6Ax
Imports GaldeLio.MyriadAXWrappers.PSQAudioEditorAx
Imports GaldeLio.MyriadAXWrappers.TrackEditor2x
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCoreGrpc6.MyriadCoreGrpc
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Messaging
Imports GaldeLio.MyriadMediaEditorCore6
Imports GaldeLio.MyriadMediaEditorCore6.UI
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.UI
Imports GaldeLio.MyriadAXWrappers
Imports GaldeLio.Multimedia6
Imports GaldeLio.Publishing6
Imports GongSolutions.Wpf.DragDrop
Imports System.Runtime.Remoting.Messaging
Imports GaldeLio.Encoder1.Core
Imports GaldeLio.Common6.UIInterfaces
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Common
Imports System.Windows.Input
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6.UI
Imports GaldeLio.MyriadPlayoutCore6.UI.LeaderCutList
Imports GaldeLio.MyriadPlayoutCore6.UI.TrackEdit
Imports GaldeLio.MyriadMediaEditorCore6.UI.MediaItemEditor
Imports GaldeLio.MyriadDatabaseCore6.ClipboardViewModels
Imports System.Windows.Threading
Imports GaldeLio.Common6.Controls


Partial Public Class MediaPreviewView
    Inherits UserControl
    Implements INotifyPropertyChanged
    Implements IViewTileStation
    Implements IViewTileDatabase
    Implements IViewTileEngine
    Implements IDropTarget

    ''' <summary>
    ''' Runs on every change to the loop collection. All loop markers are rebuilt first, then each
    ''' newly added loop also gets its own marker updated.
    ''' </summary>
    Private Async Sub _Loops_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs) Handles _Loops.CollectionChanged

        'BUGFIX #1225 - This more vague than updating only the newly added loops, 
        'but the risk is not having all of the other UI elements updated.
        Me.MediaItem.UpdateLoopMarkers()

        'Ok - update the markers, now for new ones, we should just add them to the player play list as breaks.
        If e.Action = NotifyCollectionChangedAction.Add Then

            For Each loopItem In e.NewItems
                ' The marker is chosen by the loop's position in the media item's own Loops list,
                ' not by the event's index. For example, the loop at position 2 maps to the enum
                ' value two past Loop01. A loop that is not found there gives -1 and is skipped.
                Dim index As Integer = Me._MediaItem.Loops.IndexOf(DirectCast(loopItem, MediaLoopTiming))
                If index >= 0 Then
                    UpdateMarker(CType(MediaItemTimingPointsEnum.Loop01 + index, MediaItemTimingPointsEnum))
                End If
            Next

        End If


        ' A re-cue needs three things: _IsLoading is set, no loop nudge is running, and the player
        ' holds content with a known audio format.
        If Me._IsLoading Then
            'A Media Item is loaded - I'd also assume we are not busy with a palette or main smooth edit
            If Not Me._NudgeLoopTimingActive Then
                'We need to re-cue the item again (this will also trigger the save process)
                'BUG 1019, do not cue an unloaded item
                If Me._Player?.State?.MediaItem?.AudioFormat IsNot Nothing AndAlso _
                Me._Player.State.HasContent AndAlso _
                Me._Player.State.MediaItem.AudioFormat.FormatType <> AudioFormat.FormatTypeEnum.Unknown Then


                    Await Me.CueMediaItemIntoPlayerAsync(True)

                End If

            End If
            ' The view is marked as edited whenever _IsLoading is set, even when the re-cue above
            ' was skipped.
            Me.IsEdited = True

        End If

    End Sub

    ''' <summary>
    ''' Does nothing unless both the media item and the loop exist. The loop is removed from both
    ''' lists before the markers are rebuilt, so neither list still holds it when the markers are
    ''' refreshed.
    ''' </summary>
    Private Async Sub RemoveLoop(loopItem As MediaLoopTiming)

        If IsNothing(Me._MediaItem) OrElse IsNothing(loopItem) Then Return
        Me._MediaItem.Loops.Remove(loopItem)
        Me.Loops.Remove(loopItem)
        Me._MediaItem.UpdateLoopMarkers()
        Me.UpdateMarkers()

        ' The item is re-cued so the player no longer carries the removed loop's timings.
        Await Me.CueMediaItemIntoPlayerAsync(True)

    End Sub

    Private Async Sub PlayLoop(loopItem As MediaLoopTiming)

        If Not Me._MediaItem Is Nothing AndAlso Not loopItem Is Nothing Then
            ' The item is cued with False, unlike the edit paths, and this happens before the seek
            ' so the seek acts on the freshly cued item.
            Await CueMediaItemIntoPlayerAsync(False)

            'Get the player state for the loop (start.)
            Await Me.SeekToPositionAsync(loopItem.Start)

            ' The selection is set to exactly the loop's span and the play mode to PlayAndStop,
            ' both before playback is started.
            Me.SetSelection(loopItem.Start, loopItem.Length)
            Me.PlayMode = PlayModeEnum.PlayAndStop

            ' Play is toggled only when the transport is not already playing, because toggling a
            ' playing transport would pause it. The toggle call is not awaited.
            If Me.TransportStatus <> SmoothEditTransportStatusEnum.Playing Then
                Me.PlayPauseToggleAsync()
            End If

        End If

    End Sub

    Private Async Sub SetLoopStart(item As MediaLoopTiming)

        If Not IsNothing(item) Then
            'The tilde keys call this.
            'Set the start of this loop to the selection start, or to the cursor's current location when nothing is selected.
            Dim newStart As TimeSpan = Me.SelectedStartTime
            ' With no selection, the cursor position replaces the selection start.
            If Not Me.HasMediaSelection Then
                newStart = Me.CurrentPosition
            End If
            item.Start = newStart


            ' Worked case: Start is moved to 12.0 s while End is 10.0 s, so End becomes 12.5 s, or
            ' the media end if that is earlier.
            If item.Start > item.End Then
                'Define a loop of default length
                item.End = Min(item.Start.Add(TimeSpan.FromSeconds(0.5)), Me.MediaItem.MediaLength.End)
            End If

            'Update markers first.
            Me.MediaItem.CheckTimings()

            Await Me.CueMediaItemIntoPlayerAsync(True)

            ' Each of the four nudge commands re-queries CanExecute now that the loop's timings
            ' have changed.
            Me.NudgeLoopStartLeftCommand.RaiseCanExecuteChanged()
            Me.NudgeLoopStartRightCommand.RaiseCanExecuteChanged()
            Me.NudgeLoopEndLeftCommand.RaiseCanExecuteChanged()
            Me.NudgeLoopEndRightCommand.RaiseCanExecuteChanged()
        End If


    End Sub

    Private Async Sub SetLoopEnd(item As MediaLoopTiming)

        If item IsNot Nothing Then

            Dim newEnd As TimeSpan = Me.SelectedEndTime
            ' With no selection, the cursor position replaces the selection end.
            If Not Me.HasMediaSelection Then
                newEnd = Me.CurrentPosition
            End If
            item.End = newEnd


            ' Worked case: End is set to 3.0 s while Start is 5.0 s, so Start becomes 2.5 s, or
            ' the media start if that is later.
            If item.End < item.Start Then
                'Define a loop of default length
                item.Start = Max(item.End.Subtract(TimeSpan.FromSeconds(0.5)), Me.MediaItem.MediaLength.Start)
            End If


            'Update markers first.
            Me.MediaItem.CheckTimings()

            Await Me.CueMediaItemIntoPlayerAsync(True)

            Me.NudgeLoopStartLeftCommand.RaiseCanExecuteChanged()
            Me.NudgeLoopStartRightCommand.RaiseCanExecuteChanged()
            Me.NudgeLoopEndLeftCommand.RaiseCanExecuteChanged()
            Me.NudgeLoopEndRightCommand.RaiseCanExecuteChanged()
        End If
    End Sub

    Private Async Sub SendToPlayer(player As MediaPlayerBase)

        ___BRDebug.EnterMethod2(DebugMode.Player, "")

        ' Without a media item there is nothing to send, so the method returns.
        If Me.MediaItem Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Player, "No Media Item")
            Exit Sub
        End If

        If player Is Nothing Then
            ___BRDebug.Append($"Checking for existing item {Me.MediaItem.MediaId}", DebugMode.Player, DebugIndent.None)
            ' Reuses a player that already holds this media id in the Cued status, so a second
            ' player is not taken for the same item.
            player = Me.MediaEngine?.MediaPlayers.GetPlayerByMediaId(Me.MediaItem.MediaId, 0, MediaPlayerState.StatusEnum.Cued)
        End If

        If player Is Nothing Then
            ___BRDebug.Append($"Looking for available player {Me.MediaItem.ContentType}, {Me.MediaItem.ItemType}", DebugMode.Player, DebugIndent.None)
            player = Me.MediaEngine?.GetAvailablePlayerByItemType(Me.MediaItem.ContentType, Me.MediaItem.ItemType)

        End If

        ' Returns quietly when neither search finds a player.
        If player Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Player, "No Player found")
            Exit Sub
        End If

        ' Any existing content is closed as a user action before the new cue.
        If player.State.HasContent Then
            ___BRDebug.Append($"Closing existing item in player '{player.Reference}'", DebugMode.Player, DebugIndent.None)
            Await player.CloseAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.User)
        End If

        ___BRDebug.Append("Cueing into player ", DebugMode.Player, DebugIndent.None)
        ' The player receives the result of DeepCopy, not the MediaItem instance this view keeps
        ' editing.
        Await player.CueItemAsync(Me.MediaItem.DeepCopy(), Nothing)

        ___BRDebug.ExitMethod2(DebugMode.Player, "")

    End Sub

End Class
