' Provides the loop-editing, send-to-player and drag-over behaviour of a media preview control,
' all working against the shared _MediaItem and the transport state in _TransportStatus. A new
' loop is built from the waveform selection or the playhead. It is rejected if it overlaps an
' existing loop or one already exists, and is then given a unique caption and a marker. The four
' nudge handlers shift a loop boundary by a small step, clamp it to the media and the loop's other
' edge, and restart loop playback if the preview was playing. Every handler that changes a loop
' finishes by re-raising CanExecuteChanged on all four nudge commands, because their enabled state
' depends on where the loop boundaries now sit. The constructor wires the toolbar and transport
' commands before the XAML is loaded.
Imports System.ComponentModel
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.Common6.UI
Imports GaldeLio.Localisation
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.UI
Imports GaldeLio.MyriadMediaEditorCore6.UI.SmoothEdit
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.UI
Imports GaldeLio.MyriadPlayoutCore6.UI
Imports GongSolutions.Wpf.DragDrop
Imports Prism.Commands
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Markup
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Media.Imaging
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadMediaEditorCore6
Imports GaldeLio.Multimedia6
Imports GaldeLio.MyriadAXWrappers
Imports GaldeLio.MyriadCoreGrpc6

Partial Public Class MediaPreviewView
    Inherits System.Windows.Controls.UserControl
    Implements INotifyPropertyChanged
    Implements IViewTileStation
    Implements IViewTileDatabase
    Implements IViewTileEngine
    Implements IDropTarget

#Region "Loop Commands"


    ''' <summary>
    ''' Creates the single loop an item may have and registers it in three places: the item's Loops,
    ''' this view's Loops collection and the loop marker.
    ''' </summary>
    Private Sub AddNewLoop()

        If Me._MediaItem Is Nothing Then Exit Sub

        ' The selection is trimmed to the media length first, so a loop taken from it cannot reach
        ' past the playable range.
        Me.LimitSelectionToMediaLength()

        Dim newLoopStart As TimeSpan = Me.SelectedStartTime
        Dim newLoopEnd As TimeSpan = Me.SelectedEndTime
        ' With no selection, the loop starts at the playhead and lasts two seconds; a playhead at
        ' 10s gives a loop from 10s to 12s.
        If Me.HasMediaSelection = False Then
            newLoopStart = Me.CurrentPosition
            newLoopEnd = Me.CurrentPosition + TimeSpan.FromSeconds(2)
        End If


        ' An overlap with any existing loop aborts silently. The single-loop limit below is only
        ' reported to the user when the new range does not overlap.
        Dim existingLoops = From l As MediaLoopTiming In Me._MediaItem.Loops Where l.Overlap(newLoopStart, newLoopEnd)
        Dim numOverlappingLoops As Integer = Aggregate l As MediaLoopTiming In existingLoops Select l Into Count()
        If numOverlappingLoops > 0 Then
            Exit Sub
        End If

        If Me._MediaItem.Loops IsNot Nothing AndAlso Me._MediaItem.Loops.Count >= 1 Then
            MessageBox.Show(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.CanOnlyHaveASingleLoopingSectionText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
            Exit Sub
        End If

        Dim newLoop As New MediaLoopTiming(newLoopStart, newLoopEnd)
        newLoop.MaxLoops = 9999  'currently looped at infnite amout of times  - default from hardcoreO6
        ' A zero-length loop, such as a selection whose start equals its end, is widened to two
        ' seconds but capped at the media end. A start at 30s in media ending at 31s gives an end
        ' of 31s.
        If newLoop.Length = TimeSpan.Zero Then newLoop.End = ModGeneral.Min(newLoop.Start + TimeSpan.FromSeconds(2), Me._MediaItem.MediaLength.End)

        ' If the default caption is already used, the loop tries the caption plus " 2", then " 3",
        ' and so on, until no existing loop carries that label.
        Dim i As Integer = 1
        Dim newLoopLabel As String
        newLoopLabel = newLoop.Caption
        Do While (From l As MediaLoopTiming In Me._MediaItem.Loops Where l.Caption = newLoopLabel).ToList.Count > 0
            i += 1
            newLoopLabel = newLoop.Caption & " " & i.ToInvariantString()
        Loop
        newLoop.Caption = newLoopLabel

        Me._MediaItem.Loops.Add(newLoop)
        ' CheckTimings runs after the loop is added, so the item re-validates its timing points
        ' with the new loop included.
        Me._MediaItem.CheckTimings()
        Me.Loops.Add(newLoop)

        Me._MediaItem.UpdateLoopMarkers()
        ' The marker index is LoopMarkersStart plus the loop's position in the list. With the
        ' single allowed loop, Count is 1, so the marker is LoopMarkersStart itself.
        Me.UpdateMarker(CType(MediaItemTimingPointsEnum.LoopMarkersStart + Me._MediaItem.Loops.Count - 1, MediaItemTimingPointsEnum))

        Me.NudgeLoopStartLeftCommand.RaiseCanExecuteChanged()
        Me.NudgeLoopStartRightCommand.RaiseCanExecuteChanged()
        Me.NudgeLoopEndLeftCommand.RaiseCanExecuteChanged()
        Me.NudgeLoopEndRightCommand.RaiseCanExecuteChanged()

    End Sub

    Public Property RemoveLoopCommand As DelegateCommand(Of MediaLoopTiming) = New DelegateCommand(Of MediaLoopTiming)(AddressOf RemoveLoop)

    Public Property PlayLoopCommand As DelegateCommand(Of MediaLoopTiming) = New DelegateCommand(Of MediaLoopTiming)(AddressOf PlayLoop, AddressOf IsSeekableAudio)

    Public ReadOnly Property SetMediaStartToLoopCommand As DelegateCommand(Of MediaLoopTiming) = New DelegateCommand(Of MediaLoopTiming)(AddressOf SetMediaStartToLoop)


    ''' <summary>
    ''' Moves the media's start point to the loop's start; a null loop is ignored.
    ''' </summary>
    Private Sub SetMediaStartToLoop(ByVal item As MediaLoopTiming)
        If item IsNot Nothing Then
            Me.MediaItem.MediaLength.Start = item.Start
        End If
    End Sub

    Public Property ZoomLoopCommand As DelegateCommand(Of MediaLoopTiming) = New DelegateCommand(Of MediaLoopTiming)(AddressOf ZoomLoop)

    ''' <summary>
    ''' Selects exactly the loop, then frames the waveform with one second of margin either side. A
    ''' loop from 10s to 14s shows the view from 9s to 15s.
    ''' </summary>
    Private Sub ZoomLoop(ByVal loopItem As MediaLoopTiming)

        If Me._MediaItem Is Nothing Then Exit Sub

        If loopItem Is Nothing Then Exit Sub

        Me.SetSelection(loopItem.Start, loopItem.Length)
        Me.WaveFormDisplay.SetCurrentView(loopItem.Start.Subtract(TimeSpan.FromSeconds(1)), loopItem.Length.Add(TimeSpan.FromSeconds(2)), True)

    End Sub

    Public Property NudgeLoopStartLeftCommand As DelegateCommand(Of MediaLoopTiming) = New DelegateCommand(Of MediaLoopTiming)(AddressOf NudgeLoopStartLeft, AddressOf CanNudgeLoopStartLeft)

    ''' <summary>
    ''' Disabled once the loop start is at or before the media start, since moving it further left
    ''' would fall outside the playable range.
    ''' </summary>
    Private Function CanNudgeLoopStartLeft(ByVal loopItem As MediaLoopTiming) As Boolean

        If loopItem Is Nothing Then Return False
        If Me._MediaItem Is Nothing Then Return False
        If loopItem.Start <= Me._MediaItem.MediaLength.Start Then Return False

        Return True

    End Function

    Private Sub NudgeLoopStartLeft(ByVal loopItem As MediaLoopTiming)

        If loopItem Is Nothing Then Exit Sub
        If Me._MediaItem Is Nothing Then Exit Sub

        ' Playing state is captured before the boundary moves, so the loop can be replayed
        ' afterwards with its new timing.
        Dim isPlaying As Boolean = (Me._TransportStatus = SmoothEditTransportStatusEnum.Playing)


        ' Each nudge is 20 ms, doubled to 40 ms while either Shift key is held. A start of 5.00s
        ' becomes 4.98s, or 4.96s with Shift.
        Dim amt As Single = -0.02F

        If Keyboard.IsKeyDown(Key.LeftShift) Or Keyboard.IsKeyDown(Key.RightShift) Then amt = amt * 2

        Dim newDelta As TimeSpan = loopItem.Start.Add(TimeSpan.FromSeconds(amt))

        ' Clamping only happens when the media has a length. The start is kept between the media
        ' start and the loop's own end, so the loop cannot invert.
        If Me._MediaItem.MediaLength.HasLength = True Then
            newDelta = ToRange(newDelta, Me._MediaItem.MediaLength.Start, loopItem.End)
        End If

        loopItem.Start = newDelta

        ' Restarting the loop makes the listener hear the new boundary at once rather than the old
        ' one.
        If isPlaying Then Me.PlayLoop(loopItem)

        ' A move can enable or disable any of the four nudge directions, so all four commands
        ' re-query CanExecute.
        Me.NudgeLoopStartLeftCommand.RaiseCanExecuteChanged()
        Me.NudgeLoopStartRightCommand.RaiseCanExecuteChanged()
        Me.NudgeLoopEndLeftCommand.RaiseCanExecuteChanged()
        Me.NudgeLoopEndRightCommand.RaiseCanExecuteChanged()

    End Sub

    Public Property NudgeLoopStartRightCommand As DelegateCommand(Of MediaLoopTiming) = New DelegateCommand(Of MediaLoopTiming)(AddressOf NudgeLoopStartRight, AddressOf CanNudgeLoopStartRight)

    Private Function CanNudgeLoopStartRight(ByVal loopItem As MediaLoopTiming) As Boolean

        If loopItem Is Nothing Then Return False
        If Me._MediaItem Is Nothing Then Return False
        ' The left-hand test compares the start with the media end. The nudge itself still stops
        ' the start at the loop's end through the clamp below.
        If loopItem.Start >= Me._MediaItem.MediaLength.End Then Return False

        Return True

    End Function

    Private Sub NudgeLoopStartRight(ByVal loopItem As MediaLoopTiming)

        If loopItem Is Nothing Then Exit Sub
        If Me._MediaItem Is Nothing Then Exit Sub

        Dim isPlaying As Boolean = (Me._TransportStatus = SmoothEditTransportStatusEnum.Playing)

        Dim amt As Single = 0.02F

        If Keyboard.IsKeyDown(Key.LeftShift) Or Keyboard.IsKeyDown(Key.RightShift) Then amt = amt * 2

        Dim newDelta As TimeSpan = loopItem.Start.Add(TimeSpan.FromSeconds(amt))

        If Me._MediaItem.MediaLength.HasLength = True Then
            ' Bounded by the media start and the loop end, the same bounds used when nudging left.
            newDelta = ToRange(newDelta, Me._MediaItem.MediaLength.Start, loopItem.End)
        End If

        loopItem.Start = newDelta

        If isPlaying Then Me.PlayLoop(loopItem)

        Me.NudgeLoopStartLeftCommand.RaiseCanExecuteChanged()
        Me.NudgeLoopStartRightCommand.RaiseCanExecuteChanged()
        Me.NudgeLoopEndLeftCommand.RaiseCanExecuteChanged()
        Me.NudgeLoopEndRightCommand.RaiseCanExecuteChanged()

    End Sub

    Public Property NudgeLoopEndLeftCommand As DelegateCommand(Of MediaLoopTiming) = New DelegateCommand(Of MediaLoopTiming)(AddressOf NudgeLoopEndLeft, AddressOf CanNudgeLoopEndLeft)

    Private Function CanNudgeLoopEndLeft(ByVal loopItem As MediaLoopTiming) As Boolean

        If loopItem Is Nothing Then Return False
        If Me._MediaItem Is Nothing Then Return False
        ' The loop end is checked against the media start here. The clamp in the handler uses the
        ' loop start as the lower bound.
        If loopItem.End <= Me._MediaItem.MediaLength.Start Then Return False

        Return True

    End Function
    Private Sub NudgeLoopEndLeft(ByVal loopItem As MediaLoopTiming)

        If loopItem Is Nothing Then Exit Sub
        If Me._MediaItem Is Nothing Then Exit Sub

        ' _NudgeLoopTimingActive is True only while loopItem.End is being assigned during an end
        ' nudge; start nudges never set it.
        Me._NudgeLoopTimingActive = True

        Dim isPlaying As Boolean = (Me._TransportStatus = SmoothEditTransportStatusEnum.Playing)

        Dim amt As Single = -0.02F

        If Keyboard.IsKeyDown(Key.LeftShift) Or Keyboard.IsKeyDown(Key.RightShift) Then amt = amt * 2

        Dim newDelta As TimeSpan = loopItem.End.Add(TimeSpan.FromSeconds(amt))

        If Me._MediaItem.MediaLength.HasLength = True Then
            ' The end is kept between the loop's own start and the media end, so a shortened loop
            ' cannot end before it begins.
            newDelta = ToRange(newDelta, loopItem.Start, Me._MediaItem.MediaLength.End)
        End If

        loopItem.End = newDelta
        ' The flag is cleared before any replay, so PlayLoop runs with it False.
        Me._NudgeLoopTimingActive = False

        If isPlaying Then Me.PlayLoop(loopItem)

        Me.NudgeLoopStartLeftCommand.RaiseCanExecuteChanged()
        Me.NudgeLoopStartRightCommand.RaiseCanExecuteChanged()
        Me.NudgeLoopEndLeftCommand.RaiseCanExecuteChanged()
        Me.NudgeLoopEndRightCommand.RaiseCanExecuteChanged()

    End Sub

    Public Property NudgeLoopEndRightCommand As DelegateCommand(Of MediaLoopTiming) = New DelegateCommand(Of MediaLoopTiming)(AddressOf NudgeLoopEndRight, AddressOf CanNudgeLoopEndRight)

    Private Function CanNudgeLoopEndRight(ByVal loopItem As MediaLoopTiming) As Boolean

        If loopItem Is Nothing Then Return False
        If Me._MediaItem Is Nothing Then Return False
        ' Disabled once the end already sits at or beyond the media end.
        If loopItem.End >= Me._MediaItem.MediaLength.End Then Return False

        Return True

    End Function

    Private Sub NudgeLoopEndRight(ByVal loopItem As MediaLoopTiming)

        If loopItem Is Nothing Then Exit Sub
        If Me._MediaItem Is Nothing Then Exit Sub

        Me._NudgeLoopTimingActive = True

        Dim isPlaying As Boolean = (Me._TransportStatus = SmoothEditTransportStatusEnum.Playing)

        ' Same 20 ms step as the other nudges, 40 ms with Shift; an end at 12.00s becomes 12.02s.
        Dim amt As Single = 0.02F

        If Keyboard.IsKeyDown(Key.LeftShift) Or Keyboard.IsKeyDown(Key.RightShift) Then amt = amt * 2
        Dim newDelta As TimeSpan = loopItem.End.Add(TimeSpan.FromSeconds(amt))

        If Me._MediaItem.MediaLength.HasLength = True Then
            newDelta = ToRange(newDelta, loopItem.Start, Me._MediaItem.MediaLength.End)
        End If

        loopItem.End = newDelta
        Me._NudgeLoopTimingActive = False

        If isPlaying Then Me.PlayLoop(loopItem)

        Me.NudgeLoopStartLeftCommand.RaiseCanExecuteChanged()
        Me.NudgeLoopStartRightCommand.RaiseCanExecuteChanged()
        Me.NudgeLoopEndLeftCommand.RaiseCanExecuteChanged()
        Me.NudgeLoopEndRightCommand.RaiseCanExecuteChanged()

    End Sub

    Public ReadOnly Property SetLoopStartCommand As DelegateCommand(Of MediaLoopTiming) = New DelegateCommand(Of MediaLoopTiming)(AddressOf SetLoopStart)

    Public ReadOnly Property SetLoopEndCommand As DelegateCommand(Of MediaLoopTiming) = New DelegateCommand(Of MediaLoopTiming)(AddressOf SetLoopEnd)

#End Region

    ''' <summary>
    ''' Commands are created before InitializeComponent, so they already exist when the XAML
    ''' bindings are set up.
    ''' </summary>
    Public Sub New()
        ' The toolbar, transport, editor and zoom commands, each on its handler; seeking ones need seekable audio.
        ReloadMediaItemCommand = New DelegateCommand(AddressOf ReloadMediaItem, AddressOf CanReloadMediaItem)
        ClearMediaItemCommand = New DelegateCommand(AddressOf ClearMediaItem, AddressOf CanClearMediaItem)
        AudioEditorActionCommand = New DelegateCommand(Of SmoothEditAudioEditorActionEnum?)(AddressOf ProcessAudioEditorAction, AddressOf CanExecuteAudioEditorAction)
        ScanWaveformCommand = New DelegateCommand(AddressOf ScanWaveform, AddressOf CanScanWaveform)
        PlayPauseCommand = New DelegateCommand(AddressOf PlayPauseToggleAsync, AddressOf CanPlayPause)
        PlayStopCommand = New DelegateCommand(AddressOf PlayStopToggle, AddressOf CanPlayPause)
        PlayHookCommand = New DelegateCommand(AddressOf PlayHook, AddressOf CanPlayHook)
        PlayIntroCommand = New DelegateCommand(AddressOf PlayIntro, AddressOf CanPlayIntro)
        PlayEndingCommand = New DelegateCommand(AddressOf PlayEnding, AddressOf IsSeekableAudio)
        SeekStartCommand = New DelegateCommand(AddressOf SeekStartAsync, AddressOf IsSeekableAudio)
        SeekEndCommand = New DelegateCommand(AddressOf SeekEndAsync, AddressOf IsSeekableAudio)
        SeekForwardCommand = New DelegateCommand(AddressOf SeekForward, AddressOf IsSeekableAudio)
        SeekBackwardCommand = New DelegateCommand(AddressOf SeekBackward, AddressOf IsSeekableAudio)
        StopPlaybackCommand = New DelegateCommand(AddressOf StopPlaybackByUser, AddressOf CanStopPlayback)
        FindExtroCommand = New DelegateCommand(AddressOf FindExtro, AddressOf CanFindExtro)
        ' Adding a loop is gated by CanAddLoop; AddNewLoop still performs its own overlap and
        ' single-loop checks.
        AddLoopCommand = New DelegateCommand(AddressOf AddNewLoop, AddressOf CanAddLoop)
        ZoomCommand = New DelegateCommand(Of SmoothEditZoomModeEnum?)(AddressOf ZoomExecute, AddressOf CanZoom)

        ' This call is required by the designer.
        InitializeComponent()

    End Sub

    Public ReadOnly Property SendToPlayerCommand As DelegateCommand(Of MediaPlayerBase) = New DelegateCommand(Of MediaPlayerBase)(AddressOf SendToPlayer, AddressOf CanSendToPlayer)

    ''' <summary>
    ''' The target player argument is not consulted; sending is allowed whenever the current item
    ''' has playable content.
    ''' </summary>
    Private Function CanSendToPlayer(ByVal item As MediaPlayerBase) As Boolean
        Return (Me.MediaItem IsNot Nothing AndAlso Me.MediaItem.HasPlayableContent)
    End Function

    Public ReadOnly Property SendHookToPlayerCommand As DelegateCommand(Of MediaPlayerBase) = New DelegateCommand(Of MediaPlayerBase)(AddressOf SendHookToPlayer, AddressOf CanSendHookToPlayer)

    ''' <summary>
    ''' A hook can only be sent when the item's hook range has a length.
    ''' </summary>
    Private Function CanSendHookToPlayer(ByVal item As MediaPlayerBase) As Boolean
        Return (Me.MediaItem IsNot Nothing AndAlso Me.MediaItem.Hook.HasLength)
    End Function

    ''' <summary>
    ''' Shadows hides the inherited DragOver member of the same name, so this method serves only the
    ''' GongSolutions IDropTarget contract.
    ''' </summary>
    Private Shadows Sub DragOver(ByVal dropInfo As GongSolutions.Wpf.DragDrop.IDropInfo) Implements GongSolutions.Wpf.DragDrop.IDropTarget.DragOver
        If dropInfo Is Nothing OrElse dropInfo.Data Is Nothing Then
            dropInfo.Effects = DragDropEffects.None
            Exit Sub
        End If

        ' Dragged data is converted to a MediaItem. Only items that have a length are accepted,
        ' and they are accepted as a copy.
        Dim droppedMediaItem As MediaItem = DbCoreUIShared.GetMediaItemFromObject(dropInfo.Data)
        If droppedMediaItem Is Nothing OrElse droppedMediaItem.HasLength = False Then
            dropInfo.Effects = DragDropEffects.None
            Exit Sub
        End If

        dropInfo.Effects = DragDropEffects.Copy
    End Sub

End Class
