Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.MediaPlayerState.PlayerEventArgs
Imports Prism.Commands

Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>
    ''' The segue being edited: a log item and the items around it, played from the item's extro
    ''' through one of the engine's players, with the position played so far.
    ''' </summary>
    Partial Public Class SegueEditor
        ''' <summary>
        ''' The owning tile, which supplies the engine, database and station, refreshes the lines
        ''' and receives every status change through SetStatus.
        ''' </summary>
        Private ReadOnly _View As SegueEditorView
        Private _Player As MediaPlayerBase
        ''' <summary>
        ''' The segue position where the current run began; StopSegueAsync adds the elapsed time to
        ''' it, so a stopped segue keeps its place.
        ''' </summary>
        Private _PlayStartPosition As TimeSpan
        ''' <summary>
        ''' Its running state is what IsPlaying reports, and its elapsed time is added to
        ''' _PlayStartPosition to give CurrentPosition.
        ''' </summary>
        Private ReadOnly _Played As New Stopwatch

        Public ReadOnly Property Item As LogItem
        Public ReadOnly Property RelatedItems As New List(Of LogItem)

        Public ReadOnly Property PrimaryActionCommand As New DelegateCommand(AddressOf TogglePlayback)
        ''' <summary>Makes room for a new voice link: a new, empty log item after the item edited.</summary>
        Public ReadOnly Property StartNewVoiceLinkCommand As New DelegateCommand(AddressOf StartNewVoiceLink)

        Sub New(view As SegueEditorView)
            _View = view
        End Sub

        Public Sub DisplaySegue(item As LogItem, relatedItems As List(Of LogItem))
            ' Any segue still playing is stopped first, which closes its player and drops the
            ' status to None before the new item is shown.
            StopSegueAsync()
            _Item = item
            Me.RelatedItems.Clear()
            If relatedItems IsNot Nothing Then Me.RelatedItems.AddRange(relatedItems)
            ' A new item is only cued here; nothing plays until StartPlayback or a seek.
            SetStatus(If(item Is Nothing, StatusEnum.None, StatusEnum.Cued))
            _View.RefreshDetails()
        End Sub

        Public ReadOnly Property IsPlaying As Boolean
            Get
                Return _Played.IsRunning
            End Get
        End Property

        ''' <summary>Where the segue is: the item's extro start to begin with, then as played.</summary>
        Public ReadOnly Property CurrentPosition As TimeSpan
            Get
                ' For example, with the extro at 3:10 and 5 seconds played, the result is 3:15;
                ' after a stop, the elapsed time is folded into the start, so the value holds.
                Return _PlayStartPosition + _Played.Elapsed
            End Get
        End Property

        Public Sub StartPlayback()
            ' With no media item or no extro, playback starts from zero.
            PlayFromAsync(If(Item?.MediaItem?.Extro?.Start, TimeSpan.Zero))
        End Sub

        Public Function SeekSegueAsync(position As TimeSpan) As Task(Of Boolean)
            Return PlayFromAsync(position)
        End Function

        Private Async Function PlayFromAsync(position As TimeSpan) As Task(Of Boolean)
            ' Stopping first closes the previous player and resets the clock, so two players never
            ' run for one segue.
            Await StopSegueAsync()
            _PlayStartPosition = position
            Dim media = Item?.MediaItem
            ' A fresh free audio player is taken on every play; it may be Nothing when all players
            ' are busy.
            _Player = _View.MediaEngine?.MediaPlayers.GetAvailablePlayer(MyriadCore6.MediaContentTypesEnum.Audio)
            If media IsNot Nothing AndAlso _Player IsNot Nothing Then
                ' Cue, seek and play run in that order, and the first failure returns False before
                ' the clock restarts. With no media or no free player, the clock still starts and
                ' the status becomes Playing.
                If Not Await _Player.CueItemAsync(media, Nothing) OrElse
                   Not Await _Player.SeekPositionAsync(position, ActionSourceEnum.eAutomation) OrElse
                   Not Await _Player.PlayAsync(ActionSourceEnum.eAutomation) Then Return False
            End If
            _Played.Restart()
            SetStatus(StatusEnum.Playing)
            Return True
        End Function

        Public Async Function StopSegueAsync() As Task(Of Boolean)
            ' Keeps the position reached: 3:10 plus 5 seconds becomes a start of 3:15 for the next
            ' run.
            If _Played.IsRunning Then _PlayStartPosition += _Played.Elapsed
            _Played.Reset()
            Dim player = _Player
            ' _Player is cleared before the close is awaited, so a play that begins meanwhile does
            ' not reuse the closing player.
            _Player = Nothing
            SetStatus(StatusEnum.None)
            ' True when there was no player to close; otherwise the player's close result.
            Return player Is Nothing OrElse Await player.CloseAsync(ActionSourceEnum.eAutomation)
        End Function

        Private Sub TogglePlayback()
            If IsPlaying Then StopSegueAsync() Else StartPlayback()
        End Sub

        Private Sub StartNewVoiceLink()
            If Item Is Nothing Then Return
            ' The shared playout log of the view's station is used; nothing is added without a
            ' database or log.
            Dim log = _View.MyriadDatabase?.GetSharedPlayoutLog(_View.StationId, True)
            If log Is Nothing Then Return
            ' The new item gets the sequence the log gives for an insert right after the edited
            ' item, so it sits between the item and the next one.
            Dim voiceLink As New LogItem With {.ItemType = MyriadCore6.MyriadItemTypes.VoiceLink, .ItemSequence = log.GetInsertSequenceAfter(Item.ItemSequence, False, True)}
            ' The link goes into RelatedItems only when the write succeeds; if Item is not in the
            ' list, IndexOf gives -1 and the link goes first.
            If log.WriteNewItem(voiceLink, True) Then RelatedItems.Insert(RelatedItems.IndexOf(Item) + 1, voiceLink)
            _View.RefreshDetails()
        End Sub
    End Class
End Namespace
