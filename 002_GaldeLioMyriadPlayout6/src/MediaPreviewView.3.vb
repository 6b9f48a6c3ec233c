' Handles media dropped onto the preview and cues an item's hook segment on a media player. A drop
' resolves the dragged data to a media item, preferring a log item and falling back to a plain
' media item. Data with no item, or an item without length, is refused. An accepted item is opened
' by its media id, and playback resumes if the player was playing before the drop. The hook path
' needs MediaItem and its Hook value set before it is called.
Imports System.Windows
Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI
Imports GaldeLio.Directory6
Imports GaldeLio.HardCoreClient6
Imports GaldeLio.Multimedia6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadAXWrappers
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Adverts
Imports GaldeLio.MyriadDatabaseCore6.UI
Imports GaldeLio.MyriadMediaEditorCore6.UI
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.UI
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.UI
Imports GaldeLio.MyriadPlayoutCore6.UI.MediaPreviewToolBar
Imports GaldeLio.Publishing6
Imports GaldeLio.SmoothStream6
Imports GongSolutions.Wpf.DragDrop
Imports Microsoft.VisualBasic.CompilerServices
Imports Telerik.Windows.Controls

Partial Public Class MediaPreviewView
    Inherits System.Windows.Controls.UserControl
    Implements IDropTarget

    ''' <summary>
    '''  Sends Hook to the Player but the MediaItem with Hook value needs to be set first.
    '''  It only send the hook when player don't have MediaItem or item has been changed.
    ''' </summary>
    ''' <param name="player">Optional new Player object to check agains</param>
    private Async Sub SendHookToPlayer(player As MediaPlayerBase)
        ' Without a current item there is no media id, content type or hook to work with, so
        ' nothing is cued.
        If MediaItem Is Nothing Then Exit Sub

        If player Is Nothing Then
            ' The player already holding this media id is tried first; an available player for the
            ' content and item type is only the fallback.
            player = MediaEngine?.MediaPlayers.GetPlayerByMediaId(MediaItem.MediaId)
        End If

        If player Is Nothing Then player = MediaEngine?.GetAvailablePlayerByItemType(MediaItem.ContentType, MediaItem.ItemType)

        If player Is Nothing Then Exit Sub

        ' Any loaded content is closed first so the hook segment is cued on an empty player.
        If player.State.HasContent Then
            Await player.CloseAsync()
        End If

        Await player.CueItemSegmentAsync(MediaItem.DeepCopy(), MediaItem.Hook, MediaPlayerState.SegmentTypeEnum.Hook)
    End Sub
#Region " IDropTarget Implementation "

    Private Async Sub DropInterface_Drop(dropInfo As IDropInfo) Implements IDropTarget.Drop
        If dropInfo IsNot Nothing AndAlso dropInfo.Data IsNot Nothing Then
            Dim item As MediaItem = Nothing
            Dim param As New MediaPlayerBase.ItemParams
            ' A log item wins over a bare media item; the media item is only looked up when the
            ' data is not a log item.
            Dim logItem = DbCoreUIShared.GetLogItemFromObject(dropInfo.Data)
            If logItem IsNot Nothing Then
                param.PlayMediaSource = MediaEngCoreShared.PlayMediaSourceEnum.FromPlaylist
                param.LogReference = logItem.Reference
                param.SchedulerReference = logItem.ExtSchedulerReference
                item = logItem.MediaItem
            Else
                item = DbCoreUIShared.GetMediaItemFromObject(dropInfo.Data)
            End If


            If item Is Nothing Then
                dropInfo.Effects = DragDropEffects.None
                Return
            End If

            ' An item without length is refused with no drop effect.
            If item Is Nothing OrElse Not item.HasLength Then
                dropInfo.Effects = DragDropEffects.None
                Return
            End If

            item = item?.DeepCopy()

            ' The status is read before opening so playback resumes only if the player was playing
            ' when the drop happened.
            Dim playAfter = Me.Player.State.Status = MediaPlayerState.StatusEnum.Playing
            ' Does also unsubscribe and subscribe to the events 
            Await OpenMediaAsync(item.MediaId)

            If playAfter Then Play()

            dropInfo.Effects = DragDropEffects.Move
        Else
            ' A drop with no info or no data is refused.
            dropInfo.Effects = DragDropEffects.None
        End If
    End Sub

#End Region

End Class
