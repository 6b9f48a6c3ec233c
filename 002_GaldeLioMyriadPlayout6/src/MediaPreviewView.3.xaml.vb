' Backs the media preview control's toolbar, playback, clipping, find-extro and loop commands,
' with the can-execute checks that gate them on the loaded MediaItem, the _IsLoading flag, the
' current selection and the _EditorDoingAction flag. WaveHighlightChanged reads the waveform
' display's highlight, or the player position when there is no peak file, and passes it to
' SetSelectionProperties. That stores the selection, raises change notifications and sets
' HasMediaSelection, which decides whether Cut and Crop are enabled. SetSelection goes the other
' way and pushes a selection into the waveform display. Events from the _CopyAudioFile helper
' drive the progress bar, and IsEdited passes the unsaved-changes state on to the view model and
' the media item.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.Common6.UI.ViewModel
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.UI
Imports GaldeLio.MyriadMediaEditorCore6.UI.SmoothEdit
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.UI
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayout6.My.Resources
Imports GaldeLio.MyriadPlayoutCore6.UI
Imports GaldeLio.Multimedia6
Imports GongSolutions.Wpf.DragDrop
Imports Prism.Commands
Imports GaldeLio.MyriadAXWrappers
Imports GaldeLio.MyriadAXWrappers.PSQAudioEditorAx
Imports System.Windows
Imports System.Windows.Threading
Imports GaldeLio.MyriadPlayoutCore6.General
Imports GaldeLio.Common6.UI.General
Imports GongSolutions.Wpf.DragDrop.Utilities
Imports System.Windows.Controls
Imports GaldeLio.MyriadMediaEngineCore6.UI.General
Imports GaldeLio.Publishing6
Imports Telerik.Windows.Controls
Imports GaldeLio.MyriadCoreGrpc6.Clients
Imports GaldeLio.MyriadDatabaseCore6.UI.General
Imports Telerik.Windows.Controls.Navigation

Partial Public Class MediaPreviewView
    Inherits System.Windows.Controls.UserControl

#Region "Toolbar buttons"

    Public Property ReloadMediaItemCommand As DelegateCommand

    ''' <summary>
    ''' Disabled while loading or when no item is selected; the Clear command uses the same test.
    ''' </summary>
    Private Function CanReloadMediaItem() As Boolean
        Return Not _IsLoading AndAlso MediaItem IsNot Nothing
    End Function

    ''' <summary>
    ''' Reload selected Media Item from database - overwriting any changes
    ''' </summary>
    Private Sub ReloadMediaItem()
        ReloadDetailsAsync(False)
    End Sub

    ''' <summary>
    ''' Clear selected Media Item - to start from fresh
    ''' </summary>
    Public Property ClearMediaItemCommand As DelegateCommand

    Private Function CanClearMediaItem() As Boolean
        Return Not _IsLoading AndAlso MediaItem IsNot Nothing
    End Function

    Private Sub ClearMediaItem()
        ClearDetailsAsync(False)
    End Sub

    ''' <summary>
    ''' Refreshes button states on focus, because their can-execute results depend on _IsLoading and
    ''' MediaItem, which may have changed while the control was unfocused.
    ''' </summary>
    Private Sub Me_GotFocus(sender As Object, e As EventArgs) Handles Me.GotFocus
        UpdateButtons()
    End Sub
#End Region

#Region "Receipt of position and selection changes from waveform"

    ''' <summary>
    ''' Only pushes the selection to the waveform display; in this file the selection properties are
    ''' written only by SetSelectionProperties.
    ''' </summary>
    Public Sub SetSelection(startTime As TimeSpan, duration As TimeSpan)
        ' Only negative durations are rejected; a zero duration passes and is forwarded as an
        ' empty selection.
        If duration < TimeSpan.Zero Then
            Return
        End If

        If _MediaItem Is Nothing Then
            Return
        End If
        With WaveFormDisplay
            ' Invoke runs on the waveform's dispatcher and blocks the caller until it finishes, so
            ' this can be called from a non-UI thread.
            .Dispatcher.Invoke(Sub()
                                   .SetSelection(startTime, duration)
                               End Sub)
        End With
    End Sub

    Public Property HasMediaSelection As Boolean
        Get
            Return _HasMediaSelection
        End Get
        Private Set(value As Boolean)
            ' Notifies only on an actual change, so repeated highlight updates with the same state
            ' do not refresh bindings.
            If Not _HasMediaSelection.Equals(value) Then
                _HasMediaSelection = value
                NotifyPropertyChanged("HasMediaSelection")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Writes the backing fields directly and raises a notification for each; HasMediaSelection is
    ''' true only for a strictly positive length.
    ''' </summary>
    Private Sub SetSelectionProperties(startTime As TimeSpan, length As TimeSpan)
        _SelectedStartTime = startTime
        NotifyPropertyChanged("SelectedStartTime")

        _SelectedLength = length
        NotifyPropertyChanged("SelectedLength")

        ' SelectedEndTime is computed and has no field of its own, so it must be notified whenever
        ' start or length changes.
        NotifyPropertyChanged("SelectedEndTime")

        HasMediaSelection = length > TimeSpan.Zero

        AddLoopCommand.RaiseCanExecuteChanged()
    End Sub

    Public ReadOnly Property SelectedStartTime As TimeSpan
        Get
            Return _SelectedStartTime
        End Get
    End Property

    Public ReadOnly Property SelectedLength As TimeSpan
        Get
            Return _SelectedLength
        End Get
    End Property

    Public ReadOnly Property SelectedEndTime As TimeSpan
        Get
            ' For example, a start of 10 s and a length of 5 s gives an end of 15 s.
            Return _SelectedStartTime + _SelectedLength
        End Get
    End Property

    ''' <summary>
    ''' Requires MediaItem to be set, since MediaLength is read before SetSelection's null check.
    ''' Both ends are passed through ToRange against MediaLength.Start and End, and the length is
    ''' recomputed from the two results, so moving one end changes the length rather than shifting
    ''' the other end.
    ''' </summary>
    Private Sub LimitSelectionToMediaLength()
        Dim NewStartTime = ToRange(_SelectedStartTime, MediaItem.MediaLength.Start, MediaItem.MediaLength.End)
        Dim NewEnd = ToRange(_SelectedStartTime + _SelectedLength, MediaItem.MediaLength.Start, MediaItem.MediaLength.End)
        Dim NewLength = NewEnd - NewStartTime
        SetSelection(NewStartTime, NewLength)
    End Sub

    Public Property CurrentPosition As TimeSpan
        Get
            Return _CurrentPosition
        End Get
        Private Set(value As TimeSpan)
            ' Change-only notification, like the other position properties below.
            If Not _CurrentPosition.Equals(value) Then
                _CurrentPosition = value
                NotifyPropertyChanged("CurrentPosition")
            End If
        End Set
    End Property

    Public Property CurrentPositionProgress As Single
        Get
            Return _CurrentPositionProgress
        End Get
        Set(value As Single)
            If Not _CurrentPositionProgress.Equals(value) Then
                _CurrentPositionProgress = value
                NotifyPropertyChanged("CurrentPositionProgress")
            End If
        End Set
    End Property

    Public Property CurrentPositionSection As MediaPlayerState.CurrentSectionEnum
        Get
            Return _CurrentPositionSection
        End Get
        Private Set(value As MediaPlayerState.CurrentSectionEnum)
            If Not _CurrentPositionSection.Equals(value) Then
                _CurrentPositionSection = value
                NotifyPropertyChanged("CurrentPositionSection")
            End If
        End Set
    End Property

    ''' <summary>
    ''' With a peak file the waveform highlight is used, and a highlight shorter than 10 ms becomes
    ''' a zero length. For example, a 0.005 s click gives no selection, and Cut and Crop stay
    ''' disabled. Without a peak file the start is the player's actual played time unless the player
    ''' is closed, and the length stays zero.
    ''' </summary>
    Public Sub WaveHighlightChanged()

        Dim StartTime As TimeSpan = TimeSpan.Zero
        Dim Length As TimeSpan = TimeSpan.Zero

        If WaveFormDisplay.PeakFile IsNot Nothing Then
            StartTime = WaveFormDisplay.HighlightStartTime
            Length = WaveFormDisplay.HighlightLength
            ' Treats very short highlights, such as a plain click, as a caret position rather than
            ' a selection.
            If Length < TimeSpan.FromSeconds(0.01) Then
                Length = TimeSpan.Zero
            End If
        Else
            If _Player.State.Status <> MediaPlayerState.StatusEnum.Closed Then
                StartTime = _Player.State.PlayedTimeActual
            End If
        End If

        SetSelectionProperties(StartTime, Length)

        UpdateZoomButtons()

        ' BeginInvoke only queues the refresh, so the command's CanExecute is re-queried later on
        ' the application dispatcher, after this method returns.
        Application.Current.Dispatcher.BeginInvoke(Sub()
                                                       AudioEditorActionCommand.RaiseCanExecuteChanged()
                                                   End Sub)
        Return
    End Sub

    ''' <summary>
    ''' Selects from zero to TotalLength, not from MediaLength.Start. _MediaItem is read directly,
    ''' so it must be set before this is called.
    ''' </summary>
    Public Sub AudioSelectAll()
        SetSelection(TimeSpan.Zero, _MediaItem.TotalLength)
    End Sub
#End Region

#Region "Calculate waveform (peak) file"

    ''' <summary>
    ''' At the end of the add phase the progress bar is redisplayed with an empty description.
    ''' </summary>
    Private Sub _CopyAudio_AddAudioEnd() Handles _CopyAudioFile.AddAudioEndEvent
        DisplayProgressBar("")
    End Sub
    ''' <summary>
    ''' The add and scan phases both report into the same CurrentActionProgress value.
    ''' </summary>
    Private Sub _CopyAudioFile_AddAudioProgress(sender As Object, e As CopyAudioFileBase.ProgressCancelEventArgs) Handles _CopyAudioFile.AddAudioProgressEvent
        Progress.CurrentActionProgress = e.ProgressPercentage
    End Sub
    Private Sub _CopyAudioFile_AddAudioStart(sender As Object, e As ComponentModel.CancelEventArgs) Handles _CopyAudioFile.AddAudioStartEvent
        DisplayProgressBar(_CopyAudioFile.CopyDescription)
    End Sub
    Private Sub _CopyAudioFile_ScanAudioProgress(sender As Object, e As CopyAudioFileBase.ProgressCancelEventArgs) Handles _CopyAudioFile.ScanAudioProgressEvent
        Progress.CurrentActionProgress = e.ProgressPercentage
    End Sub
    ''' <summary>
    ''' The scan phase shows the copy description wrapped in a formatted resource string, which sets
    ''' it apart from the add phase.
    ''' </summary>
    Private Sub _CopyAudio_ScanAudioStart(sender As Object, e As ComponentModel.CancelEventArgs) Handles _CopyAudioFile.ScanAudioStartEvent
        DisplayProgressBar(String.Format(PlayoutStringResources.ValueScanParenthesesText, _CopyAudioFile.CopyDescription))
    End Sub

    Public Property PeakFile As PeakFile
        Get
            Return _PeakFile
        End Get
        Private Set(value As PeakFile)
            ' Notifies whenever the current value is Nothing, even if the new value is also
            ' Nothing; HasPeakFile is derived, so it is notified together with PeakFile.
            If _PeakFile Is Nothing OrElse Not _PeakFile.Equals(value) Then
                _PeakFile = value
                NotifyPropertyChanged("PeakFile")
                NotifyPropertyChanged("HasPeakFile")
            End If
        End Set
    End Property

    Public ReadOnly Property HasPeakFile As Boolean
        Get
            Return _PeakFile IsNot Nothing
        End Get
    End Property

#End Region

#Region "Edit waveform"

    ''' <summary>
    ''' Indicates whether the current item has been edited but not saved to the database
    ''' </summary>
    Public Property IsEdited As Boolean
        Get
            Return _IsEdited
        End Get
        Private Set(value As Boolean)
            ' On a change the flag is passed to the view model and, if one is loaded, to the media
            ' item; the Clear command refresh is queued on the dispatcher.
            If Not _IsEdited.Equals(value) Then
                _IsEdited = value
                _ViewModel.IsEdited = value
                If _MediaItem IsNot Nothing Then
                    _MediaItem.IsEdited = value
                End If
                Application.Current.Dispatcher.BeginInvoke(Sub()
                                                               ClearMediaItemCommand.RaiseCanExecuteChanged()
                                                           End Sub)
                NotifyPropertyChanged("IsEdited")
            End If
        End Set
    End Property

    Public Sub SetTextEdited()
        ' Sets the edited flag through the property, so the view model and the media item are
        ' updated too.
        IsEdited = True
    End Sub

    Public Sub ClearEdits()
        ' Only resets the flag between debug enter and exit traces; no media data is reverted
        ' here.
        _BRDebug.EnterMethod()
        IsEdited = False
        _BRDebug.ExitMethod()
    End Sub

#End Region

#Region "Copy audio"

    ''' <summary>
    ''' While this flag is set, CanExecuteAudioEditorAction returns False for every action. The
    ''' null-conditional operators skip the queued refresh when there is no Application or
    ''' Dispatcher.
    ''' </summary>
    Private Sub SetEditorDoingAction()
        _EditorDoingAction = True
        Application.Current?.Dispatcher?.BeginInvoke(Sub()
                                                         AudioEditorActionCommand.RaiseCanExecuteChanged()
                                                         ScanWaveformCommand.RaiseCanExecuteChanged()
                                                     End Sub)
    End Sub

    Private Sub ClearEditorDoingAction()
        ' Clearing the flag queues the same two command refreshes, so the buttons become enabled
        ' again.
        _EditorDoingAction = False
        Application.Current?.Dispatcher?.BeginInvoke(Sub()
                                                         AudioEditorActionCommand.RaiseCanExecuteChanged()
                                                         ScanWaveformCommand.RaiseCanExecuteChanged()
                                                     End Sub)
    End Sub

#Region "Clipping actions"

    Public Property AudioEditorActionCommand As DelegateCommand(Of SmoothEditAudioEditorActionEnum?)

    ''' <summary>
    ''' Checks run in order: a null action, a busy editor and a missing item each disable the
    ''' command. After that, EntireItem is always enabled and Cut and Crop need a selection. For
    ''' example, with an item loaded and no selection, Cut is disabled.
    ''' </summary>
    Private Function CanExecuteAudioEditorAction(action As SmoothEditAudioEditorActionEnum?) As Boolean
        If action Is Nothing Then
            Return False
        End If
        If _EditorDoingAction Then
            Return False
        End If
        If _MediaItem Is Nothing Then
            Return False
        End If

        Select Case action
            Case SmoothEditAudioEditorActionEnum.EntireItem
                'Always enabled
                Return True
            Case SmoothEditAudioEditorActionEnum.Cut,
                 SmoothEditAudioEditorActionEnum.Crop
                Return _HasMediaSelection
            Case Else
                Return False
        End Select
    End Function

    Private Sub ProcessAudioEditorAction(action As SmoothEditAudioEditorActionEnum?)

        If action Is Nothing Then
            Return
        End If

        ' The action name is tracked as a metric for every non-null action before it is
        ' dispatched.
        Dim Param As New Dictionary(Of String, String)
        Param("Action") = action.Value.ToString
        MetricsWatcher.TrackEvent("AudioEditorAction", Param, Nothing)

        Select Case action
            Case SmoothEditAudioEditorActionEnum.EntireItem
                AudioSelectAll()
        End Select
    End Sub

    ''' <summary>
    ''' The limit is strict, so exactly 1:15:00 passes; anything longer shows a message box and
    ''' returns False.
    ''' </summary>
    Private Function CheckFullEditorLimits() As Boolean
        'Check to see whether the selection is too long to process in one go
        If SelectedLength > New TimeSpan(1, 15, 0) Then
            'Length exceeded
            MessageBox.Show(PlayoutStringResources.MaximumLengthAudioSelectionCanBeProcessedInOneGo1Hour15MinsText,
                            Global.GaldeLio.Common6.General.GetApplicationTitle,
                            MessageBoxButton.OK,
                            MessageBoxImage.Information)
            Return False
        End If
        Return True
    End Function

#End Region

#End Region

#Region "Playback"

    ''' <summary>
    ''' Audio, playlist files and graphics are playable; every other content type, or no item, is
    ''' not.
    ''' </summary>
    Public ReadOnly Property IsPlayableContentType As Boolean
        Get
            If _MediaItem Is Nothing Then
                Return False
            End If

            Select Case _MediaItem.ContentType
                Case MediaContentTypesEnum.SimpleAudio, MediaContentTypesEnum.PlaylistFile
                    Return True
                Case MediaContentTypesEnum.Graphic
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property

    Public Property PlayMode As PSQAudioEditorAx.PlayModeEnum
        Get
            Return _PlayMode
        End Get
        Set(value As PSQAudioEditorAx.PlayModeEnum)
            ' A running playback is stopped before the new mode is stored, so it never continues
            ' under a changed mode.
            If Not _PlayMode.Equals(value) Then
                If TransportStatus = SmoothEditTransportStatusEnum.Playing Then
                    StopPlaybackByUser()
                End If
                _PlayMode = value
                NotifyPropertyChanged("PlayMode")
            End If
        End Set
    End Property

    Public Property TransportStatus As SmoothEditTransportStatusEnum
        Get
            Return _TransportStatus
        End Get
        Private Set(value As SmoothEditTransportStatusEnum)
            If Not _TransportStatus.Equals(value) Then
                _TransportStatus = value
                NotifyPropertyChanged("TransportStatus")
            End If
        End Set
    End Property

#Region "Play control commands"

    Public Property PlayPauseCommand As DelegateCommand

    ''' <summary>
    ''' Needs only an item with a length; unlike IsSeekableAudio, the content type is not checked.
    ''' </summary>
    Private Function CanPlayPause() As Boolean
        If _MediaItem Is Nothing Then
            Return False
        End If
        If Not _MediaItem.HasLength Then
            Return False
        End If
        Return True
    End Function

    Public Property PlayHookCommand As DelegateCommand

    ''' <summary>
    ''' Returning Nothing from a Boolean function gives False in Visual Basic, so non-seekable items
    ''' disable the command.
    ''' </summary>
    Private Function CanPlayHook() As Boolean
        'Assume that if a media item is selected then there is now selection
        If Not IsSeekableAudio() Then
            Return Nothing
        End If
        Return _MediaItem.Hook.HasLength
    End Function

    Public Property PlayIntroCommand As DelegateCommand

    ''' <summary>
    ''' Same pattern as CanPlayHook, but tests the intro section's length.
    ''' </summary>
    Private Function CanPlayIntro() As Boolean
        'Assume that if a media item is selected then there is now selection
        If Not IsSeekableAudio() Then
            Return Nothing
        End If
        Return _MediaItem.Intro.HasLength
    End Function

    Public Property PlayEndingCommand As DelegateCommand

    Public Property SeekStartCommand As DelegateCommand

    Public Property SeekEndCommand As DelegateCommand

    Public Property StopPlaybackCommand As DelegateCommand

    ''' <summary>
    ''' Enabled only while the player is Playing or Pausing and the item has a length.
    ''' </summary>
    Private Function CanStopPlayback() As Boolean
        If _MediaItem Is Nothing Then
            Return False
        End If
        Select Case _Player.State.Status
            Case MediaPlayerState.StatusEnum.Playing, MediaPlayerState.StatusEnum.Pausing
                If Not _MediaItem.HasLength Then
                    Return False
                End If
                Return True
            Case Else
                Return False
        End Select
    End Function

    Public Property PlayStopCommand As DelegateCommand

    Public Property SeekForwardCommand As DelegateCommand

    ''' <summary>
    ''' Requires an item with a length that is not a graphic; used by the hook and intro checks.
    ''' </summary>
    Private Function IsSeekableAudio() As Boolean
        ' Disable play control if Media Item not clicked on
        If _MediaItem Is Nothing Then
            Return False
        End If

        'Disable if no length
        If Not _MediaItem.HasLength Then
            Return False
        End If

        Select Case _MediaItem.ContentType
            Case MediaContentTypesEnum.Graphic
                Return False
        End Select

        Return True
    End Function

    Public Property SeekBackwardCommand As DelegateCommand

#End Region

#Region "Find Extro"

    Public Property FindExtroCommand As DelegateCommand

    ''' <summary>
    ''' Limited to simple audio and playlist files that have a length.
    ''' </summary>
    Private Function CanFindExtro() As Boolean
        If _MediaItem Is Nothing OrElse Not _MediaItem.HasLength Then
            Return False
        End If
        If _MediaItem.ContentType <> MediaContentTypesEnum.SimpleAudio AndAlso
            _MediaItem.ContentType <> MediaContentTypesEnum.PlaylistFile Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Runs synchronously with a fresh NAudio copier and the threshold in dB from the database
    ''' media settings. On success with a positive start, the extro is set to run from that start to
    ''' the end of the media, and then the timings are checked.
    ''' </summary>
    Private Sub FindExtro()
        Dim Threshold As Single = _MyriadDatabase.DatabaseSettings.Media.AutoExtroThresholddB

        ' Assigning the field that the Handles clauses above name attaches those handlers, so this
        ' scan's progress is shown in the progress bar.
        _CopyAudioFile = New CopyAudioFileNAudio

        With _CopyAudioFile
            .CopyDescription = PlayoutStringResources.FindingExtroEllipsisText

            Dim ExtroStart As TimeSpan
            ' When custom gain is off, 0 is passed instead of Nothing.
            Dim PlayGain As Single? = If(ViewModel.UseCustomPlayGain, ViewModel.CustomPlayGain, 0)
            If .AutoFindExtroBydB(_MediaItem.MediaLocation, _MediaItem.MediaLength.End, Threshold, PlayGain, ExtroStart) = CopyResultEnum.Succeeded Then
                ' A zero extro start leaves the existing extro unchanged.
                If ExtroStart > TimeSpan.Zero Then
                    _MediaItem.Extro.SetStartAndEnd(ExtroStart, _MediaItem.MediaLength.End)
                    _MediaItem.CheckTimings()
                End If
            End If

            ' Runs whether or not the search succeeded; the helper is then disposed and the field
            ' cleared, which also detaches its event handlers.
            HideProgressBar()
            _CopyAudioFile?.Dispose()
            _CopyAudioFile = Nothing
        End With
    End Sub

#End Region

#End Region

#Region "Loops"

    Public Property Loops As TrulyObservableCollection(Of MediaLoopTiming)
        Get
            ' Created lazily, so the getter never returns Nothing, even after the setter has
            ' stored Nothing.
            If _Loops Is Nothing Then
                _Loops = New TrulyObservableCollection(Of MediaLoopTiming)
            End If
            Return _Loops
        End Get
        Set(value As TrulyObservableCollection(Of MediaLoopTiming))
            ' As with PeakFile, notifies whenever the current value is Nothing.
            If _Loops Is Nothing OrElse Not _Loops.Equals(value) Then
                _Loops = value
                NotifyPropertyChanged("Loops")
            End If
        End Set
    End Property

    Public Property AddLoopCommand As DelegateCommand

    ''' <summary>
    ''' Needs an item with a length and no load in progress; the selection is not consulted, even
    ''' though SetSelectionProperties refreshes this command.
    ''' </summary>
    Private Function CanAddLoop() As Boolean
        If _IsLoading Then
            Return False
        End If
        If _MediaItem Is Nothing Then
            Return False
        End If
        Return _MediaItem.HasLength
    End Function

#End Region

End Class
