' Part of a media preview control that writes timing points from the player position or the
' waveform selection into a timing editor's values, and keeps the waveform markers, zoom buttons,
' levels meter and progress bar in step. When a timing editor raises its set event, the handler
' reads `_Player` state and the `WaveFormDisplay` highlight, writes into
' `sender.MediaTiming.Timing` according to `sender.TimingParam`, and then calls `UpdateMarker` to
' redraw the waveform. Marker redraws share two flags: `_InhibitUpdatingMarkers` suppresses them,
' and `_EditorMarkersBeingUpdated` is raised only while `UpdateDisplay` runs. Property setters
' notify only on a real change, and `IsLoading` and `IsWorking` also make the commands re-check
' whether they can run.
Imports System.ComponentModel
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports System.Windows.Forms.VisualStyles
Imports System.Windows.Threading
Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.UI
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.UI
Imports GaldeLio.MyriadMediaEditorCore6.UI
Imports GaldeLio.MyriadPlayoutCore6.UI
Imports GongSolutions.Wpf.DragDrop
Imports Microsoft.Win32
Imports Prism
Imports Prism.Commands
Imports System.Windows.Controls

Partial Public Class MediaPreviewView
    Inherits UserControl

#Region " Editor MediaTiming Handler"

    ''' <summary>
    ''' Ignores a null sender. Takes start, end and position from the player, writes the timing
    ''' point selected by `sender.TimingParam` into the editor's timing, then refreshes the matching
    ''' waveform marker.
    ''' </summary>
    Private Sub MediaTimingEditorControl_SetTimingEvent(sender As MediaTimingEditorControl, e As EventArgs)
        If sender Is Nothing Then Exit Sub

        ' If the player is stopped, none of these is assigned, so all three stay at
        ' `TimeSpan.Zero` and any point written below becomes zero.
        Dim startTime As TimeSpan
        Dim endTime As TimeSpan
        Dim positionTime As TimeSpan

        'Get the current playback positions
        With _Player
            If Not .State.Status = MediaPlayerState.StatusEnum.Stopped Then
                ' While playing there is no usable selection, so start, end and position all
                ' collapse to the played time, clamped at zero. This makes Intro and Segue take
                ' the single-point branch further down.
                If .State.Status = MediaPlayerState.StatusEnum.Playing Then
                    startTime = Max(.State.PlayedTimeActual, TimeSpan.Zero)
                    endTime = Max(.State.PlayedTimeActual, TimeSpan.Zero)
                    positionTime = Max(.State.PlayedTimeActual, TimeSpan.Zero)
                Else
                    'We do some a special work to gather the waveform selection... just incase we need it.
                    With WaveFormDisplay
                        ' In any other non-stopped state, start is the highlight start. End is
                        ' start plus highlight length only when a selection exists, otherwise it
                        ' equals start. For example, a highlight at 10s with length 5s and a
                        ' selection gives 10s to 15s.
                        startTime = Max(.HighlightStartTime, TimeSpan.Zero)
                        If HasMediaSelection Then
                            endTime = Max(.HighlightStartTime + .HighlightLength, TimeSpan.Zero)
                        Else
                            endTime = startTime
                        End If
                    End With
                    positionTime = Max(.State.PlayedTimeActual, TimeSpan.Zero)
                End If
            End If
        End With

        Dim sentTimings = sender.MediaTiming.Timing

        Select Case sender.TimingParam
            Case TimingParamEnum.JumpTo
                'Set only the specific point. 
                If sender.MediaTiming.OverallMediaLength IsNot Nothing Then
                    ' JumpTo writes only `Start`, passed through `ToRange` with the overall media
                    ' bounds when they are known.
                    sentTimings.Start = ToRange(positionTime, sender.MediaTiming.OverallMediaLength.Start, sender.MediaTiming.OverallMediaLength.End)
                Else
                    sentTimings.Start = positionTime
                End If

            Case TimingParamEnum.Repeat
                If sender.MediaTiming.OverallMediaLength IsNot Nothing Then
                    ' Repeat writes only `Middle`, bounded in the same way as JumpTo.
                    sentTimings.Middle = ToRange(positionTime, sender.MediaTiming.OverallMediaLength.Start, sender.MediaTiming.OverallMediaLength.End)
                Else
                    sentTimings.Middle = positionTime
                End If

            Case TimingParamEnum.Intro, TimingParamEnum.Segue
                ' Start and end are bounded by the overall media length only for timings whose
                ' type is not Intro.
                If sender.MediaTiming.TimingType <> MediaItemTimingPointsEnum.Intro Then
                    If sender.MediaTiming.OverallMediaLength IsNot Nothing Then
                        startTime = ToRange(startTime, sender.MediaTiming.OverallMediaLength.Start, sender.MediaTiming.OverallMediaLength.End)
                        endTime = ToRange(endTime, sender.MediaTiming.OverallMediaLength.Start, sender.MediaTiming.OverallMediaLength.End)
                    End If
                End If

                ' Keeps the previous `Start` so that `MediaItem` Intro points holding that same
                ' value can follow the change below.
                Dim wasIntroOrStart = sentTimings.Start

                ' A range wider than the tolerance of 1 normally sets both ends. There are two
                ' exceptions: an Intro range starting at zero moves only `Start`, to the range end
                ' (e.g. 0s–12s sets `Start` to 12s); and a Segue range reaching within 0.5 of the
                ' media end moves only `End`, to the range start.
                If Not IsTimeNear(endTime, startTime, 1) Then
                    If sender.TimingParam = TimingParamEnum.Intro AndAlso startTime = TimeSpan.Zero Then
                        'If the start is zero then its just an end setting
                        sentTimings.Start = endTime
                    ElseIf sender.TimingParam = TimingParamEnum.Segue AndAlso startTime <> TimeSpan.Zero _
                        AndAlso sender.MediaTiming.OverallMediaLength IsNot Nothing _
                        AndAlso IsTimeNear(endTime, sender.MediaTiming.OverallMediaLength.End, 0.5) Then
                        'If the start is not zero and we are at the end, then its just an end setting
                        sentTimings.End = startTime
                    Else
                        sentTimings.SetStartAndEnd(startTime, endTime)
                    End If
                Else
                    'we are about the same, then we need to take into account just setting the intro.
                    Select Case sender.TimingParam
                        ' When start and end are about equal, only one side is set: Intro writes
                        ' `Start` and Segue writes `End`.
                        Case TimingParamEnum.Intro
                            sentTimings.Start = startTime
                        Case TimingParamEnum.Segue
                            sentTimings.End = endTime
                    End Select
                End If
                'I'm having trouble making this statement, but I think I have to do it...
                ' We update the MediaItems Intro Time - if it's the same as original intro time...
                If sender.MediaTiming.TimingType = MediaItemTimingPointsEnum.Intro Then
                    ' Each of the `MediaItem` Intro points (end, start, middle) that equalled the
                    ' previous `Start` is moved to the new `Start`. Points holding other values
                    ' stay where they are.
                    If MediaItem.Intro.End.Equals(wasIntroOrStart) Then MediaItem.Intro.End = sentTimings.Start

                    If MediaItem.Intro.Start.Equals(wasIntroOrStart) Then
                        MediaItem.Intro.Start = sentTimings.Start
                    End If

                    If MediaItem.Intro.Middle.Equals(wasIntroOrStart) Then
                        MediaItem.Intro.Middle = sentTimings.Start
                    End If
                    ' Runs after all three Intro points have been moved, so it checks their final
                    ' values.
                    MediaItem.CheckTimings()
                End If
        End Select

        'We only update the system with the single timing, therefore we use the specific timing for the datacontext;
        ' so we need to do something about it now.

        If sender.MediaTiming.TimingType = MediaItemTimingPointsEnum.MusicStart And _
            sender.TimingParam = TimingParamEnum.Repeat Then
            ' A Repeat on a MusicStart timing edits a point drawn as the MusicFinish marker, so
            ' that marker is redrawn instead of the MusicStart one.
            UpdateMarker(MediaItemTimingPointsEnum.MusicFinish)
        Else
            ' All other cases redraw their own marker. An Intro timing also re-cues the media item
            ' into the player, so playback uses the new intro.
            UpdateMarker(sender.MediaTiming.TimingType)
            'Also update the player 
            If sender.MediaTiming.TimingType = MediaItemTimingPointsEnum.Intro Then CueMediaItemIntoPlayerAsync(True)

            'allow the onscreen items to be updated after the edit is finished
            Dispatcher.BeginInvoke(Sub()
                                   End Sub)
        End If
    End Sub

#Region "Inhibit Marker Update properties - all in one with the update"

    ''' <summary>
    ''' While true, both `UpdateMarker` and `UpdateMarkers` return without redrawing the waveform.
    ''' The setter raises a change notification only when the value actually changes.
    ''' </summary>
    Public Property InhibitUpdatingMarkers As Boolean
        Get
            Return _InhibitUpdatingMarkers
        End Get
        Set(ByVal value As Boolean)
            If _InhibitUpdatingMarkers.Equals(value) Then Return
            _InhibitUpdatingMarkers = value
            NotifyPropertyChanged("InhibitUpdatingMarkers")
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Redraws the waveform for one timing type. It is skipped when markers are inhibited, or when
    ''' `_EditorUpdatingTiming` already equals that type.
    ''' </summary>
    Private Sub UpdateMarker(ByVal timingType As MediaItemTimingPointsEnum)
        EnterMethod()
        If _InhibitUpdatingMarkers Then ExitMethod("update inhibited") : Exit Sub
        If _EditorUpdatingTiming = timingType Then ExitMethod("editor marker is updating that item") : Exit Sub
        ' The flag is true only for the duration of the `UpdateDisplay` call, so code reached
        ' during the redraw can see that markers are being set from here.
        _EditorMarkersBeingUpdated = True
        WaveFormDisplay.UpdateDisplay(True)
        _EditorMarkersBeingUpdated = False
        ExitMethod()
    End Sub

    ''' <summary>
    ''' Like `UpdateMarker` but with no per-type check: it is skipped only when updates are
    ''' inhibited.
    ''' </summary>
    Friend Sub UpdateMarkers()
        EnterMethod()
        If _InhibitUpdatingMarkers Then ExitMethod("update inhibited") : Exit Sub
        _EditorMarkersBeingUpdated = True
        WaveFormDisplay.UpdateDisplay(True)
        _EditorMarkersBeingUpdated = False
        ExitMethod()
    End Sub

#End Region

#Region " Waveform Handlers "

    ''' <summary>
    ''' Any change of the visible range can change what zoom in or zoom out allows, so the zoom
    ''' command is re-checked.
    ''' </summary>
    Private Sub WaveFormDisplay_CurrentViewChangedEvent(sender As WaveformDisplay, e As WaveformDisplay.SampleRangeChangedEventArgs) Handles WaveFormDisplay.CurrentViewChangedEvent
        UpdateZoomButtons()
    End Sub

    Private Sub WaveFormDisplay_CurrentViewMouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles WaveFormDisplay.CurrentViewMouseDown
        If e.ChangedButton = Input.MouseButton.Right Then
            ' Records the highlight start at the moment of a right-button press.
            _RightMouseDownPosition = Me.WaveFormDisplay.HighlightStartTime
        End If
    End Sub

    ''' <summary>
    ''' A new highlight can enable or disable zoom-to-selection, so the zoom buttons are re-checked
    ''' after the highlight is processed.
    ''' </summary>
    Private Sub WaveFormDisplay_HighlightChangedEvent(sender As WaveformDisplay, ByVal sampleRangeChangedEventArgs As WaveformDisplay.SampleRangeChangedEventArgs) Handles WaveFormDisplay.HighlightChangedEvent
        WaveHighlightChanged()
        UpdateZoomButtons()
    End Sub

    Private Sub WaveFormDisplay_HighlightChangingEnded(sender As WaveformDisplay, e As System.EventArgs) Handles WaveFormDisplay.HighlightChangingEnded
    End Sub

    'FORCE AUDIO SELECTAL
    Private Sub WaveFormDisplay_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles WaveFormDisplay.MouseDoubleClick
        ' Select-all runs only on a plain left double-click. Any modifier key held, or any other
        ' button, leaves the selection unchanged.
        If Not e.ChangedButton = Input.MouseButton.Left Then Exit Sub
        If Not Input.Keyboard.Modifiers = Input.ModifierKeys.None Then Exit Sub

        AudioSelectAll()
    End Sub

    Private Sub WaveFormDisplay_MouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles WaveFormDisplay.MouseDown
        ' Gives the waveform keyboard focus on any mouse press.
        WaveFormDisplay.Focus()
    End Sub

#End Region


#Region " Commands "

#Region " Edit in Audio Editor (AE) Command "
#End Region

#Region " Scan Waveform Command "

    Public Property ScanWaveformCommand As DelegateCommand

    ''' <summary>
    ''' Returns false while a waveform scan or editor action is running, or when there is no media
    ''' item or its content does not exist. With no peak file yet it returns true; otherwise it
    ''' returns false only while the peak file is scanning.
    ''' </summary>
    Private Function CanScanWaveform() As Boolean
        If _ScanningWaveform Then Return False
        If _EditorDoingAction Then Return False
        If _MediaItem Is Nothing OrElse _MediaItem.ContentExists = ContentExistsEnum.No Then Return False
        If _PeakFile Is Nothing Then Return True
        If _PeakFile.Scanning Then Return False
        Return True
    End Function


    Private Sub SimplePositionProgressBar_MouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles SimplePositionProgressBar.MouseDown
        ' A press is handled as a move, so a single click seeks at once rather than only when
        ' dragging.
        SimplePositionProgressBar_MouseMove(sender, e)
    End Sub

    Private Sub SimplePositionProgressBar_MouseMove(sender As Object, e As Input.MouseEventArgs) Handles SimplePositionProgressBar.MouseMove
        ' Seeks only while the left or right button is held and the player is loaded (not
        ' stopped).
        If e.LeftButton = Input.MouseButtonState.Released And e.RightButton = Input.MouseButtonState.Released Then Exit Sub

        If _Player Is Nothing OrElse _Player.State.Status = MediaPlayerState.StatusEnum.Stopped Then Exit Sub
        Dim pb = TryCast(sender, ProgressBar)

        If pb Is Nothing Then Exit Sub
        Dim mousePosition = e.GetPosition(pb)
        ' The percent is the click's share of the bar width. For example, 150 px into a 600 px bar
        ' gives 100 * 150 / 600 = 25%.
        _Player.SeekActualPercentAsync(100 * mousePosition.X / pb.ActualWidth, MediaPlayerState.PlayerEventArgs.ActionSourceEnum.Unknown)
    End Sub

#End Region

#End Region

#Region " Player Control "
    Public ReadOnly Property Player As MediaPlayerLocal
        Get
            Return _Player
        End Get
    End Property

    Private Sub _Player_ActionEvent(sender As MediaPlayerBase, playerEventArgs As MediaPlayerState.PlayerEventArgs) Handles _Player.ActionEvent
        Dispatcher.BeginInvoke(Sub()

                               End Sub)
    End Sub

    Private Sub _Player_ActualPositionChangedEvent(sender As MediaPlayerBase, e As GaldeLio.SmoothStream6.AudioPlayer.PositionChangedEventArgs) Handles _Player.ActualPositionChangedEvent
        Dispatcher.BeginInvoke(Sub()

                               End Sub)
    End Sub

    ''' <summary>
    ''' Levels are shown only while playing. In any other state they are replaced by a new default
    ''' structure, so the meters reset.
    ''' </summary>
    Private Sub _Player_CurrentLevelsChanged(sender As MediaPlayerBase, ByVal levels As Multimedia6.LevelsStructure) Handles _Player.CurrentLevelsChanged
        If _Player.State.Status = MediaPlayerState.StatusEnum.Playing Then
            CurrentLevels = levels
        Else
            CurrentLevels = New Multimedia6.LevelsStructure()
        End If
    End Sub

    Public Property CurrentLevels As Multimedia6.LevelsStructure
        Get
            Return _CurrentLevels
        End Get
        Set(ByVal value As Multimedia6.LevelsStructure)
            'Make sure you only update and refresh the display when there is a viewable change
            If _CurrentLevels.Equals(value) Then Exit Property
            _CurrentLevels = value
            NotifyPropertyChanged("CurrentLevels")
        End Set
    End Property

    ''' <summary>
    ''' Queues the refresh on the application dispatcher, so callers on any thread can use it; the
    ''' commands re-check whether they can run later, on the UI thread.
    ''' </summary>
    Public Sub UpdateButtons()
        Application.Current.Dispatcher.BeginInvoke(Sub()
                                                       FindExtroCommand.RaiseCanExecuteChanged()
                                                       SeekStartCommand.RaiseCanExecuteChanged()
                                                       PlayPauseCommand.RaiseCanExecuteChanged()

                                                       PlayIntroCommand.RaiseCanExecuteChanged()
                                                       PlayHookCommand.RaiseCanExecuteChanged()
                                                       PlayEndingCommand.RaiseCanExecuteChanged()
                                                       StopPlaybackCommand.RaiseCanExecuteChanged()
                                                       SeekForwardCommand.RaiseCanExecuteChanged()
                                                       SeekBackwardCommand.RaiseCanExecuteChanged()
                                                       SeekEndCommand.RaiseCanExecuteChanged()
                                                       AudioEditorActionCommand.RaiseCanExecuteChanged()
                                                   End Sub)
    End Sub

#End Region

#Region " Zoom Controls "

    Public Property ZoomCommand As DelegateCommand(Of SmoothEditZoomModeEnum?)

    ''' <summary>
    ''' Queues the zoom command re-check on the application dispatcher, in the same way as
    ''' `UpdateButtons`.
    ''' </summary>
    Private Sub UpdateZoomButtons()
        Application.Current.Dispatcher.BeginInvoke(Sub() ZoomCommand.RaiseCanExecuteChanged())
    End Sub

    ''' <summary>
    ''' Returns false when no peak file is loaded. ZoomOut and FullAllSounds are allowed when the
    ''' view does not start at zero or further zoom-out is possible. ToSelection needs a selection.
    ''' The selection start and end modes are always allowed. A null or unlisted mode falls through
    ''' and returns the default False.
    ''' </summary>
    Private Function CanZoom(mode As SmoothEditZoomModeEnum?) As Boolean
        Dim peakFile = WaveFormDisplay?.PeakFile
        If peakFile Is Nothing Then Return False

        With WaveFormDisplay

            Select Case mode
                Case SmoothEditZoomModeEnum.ZoomOut, SmoothEditZoomModeEnum.FullAllSounds
                    Return (.CurrentViewStart <> Timespan.Zero) Or .CanZoomOut
                Case SmoothEditZoomModeEnum.ZoomIn
                    Return .CanZoomIn
                Case SmoothEditZoomModeEnum.ToSelection
                    Return (_HasMediaSelection)
                Case SmoothEditZoomModeEnum.ToSelectionStart
                    Return True
                Case SmoothEditZoomModeEnum.ToSelectionEnd
                    Return True
            End Select
        End With
    End Function

    Private Sub ZoomExecute(mode As SmoothEditZoomModeEnum?)
        Dim peakFile = WaveFormDisplay?.PeakFile
        If peakFile Is Nothing Then Return
        Select Case mode
            Case SmoothEditZoomModeEnum.FullAllSounds
                ' Shows the whole file: the view starts at sample 0 and spans the sample count
                ' from the peak file header.
                If WaveFormDisplay.PeakFile IsNot Nothing Then WaveFormDisplay.SetCurrentView(0, WaveFormDisplay.PeakFile.CurrentHeader.AudioNumberSamples, True)
            Case SmoothEditZoomModeEnum.ZoomIn
                WaveFormDisplay.ZoomIn(True)
            Case SmoothEditZoomModeEnum.ZoomOut
                WaveFormDisplay.ZoomOut(True)
            Case SmoothEditZoomModeEnum.ToSelection
                WaveFormDisplay.ZoomToSelection(True)
            Case SmoothEditZoomModeEnum.ToSelectionStart
                WaveFormDisplay.ZoomToSelectionStart(True)
            Case SmoothEditZoomModeEnum.ToSelectionEnd
                WaveFormDisplay.ZoomToSelectionEnd(True)
        End Select
    End Sub

    Private Sub ZoomAudio(ByVal startSample As Integer, ByVal endSample As Integer)
        ' `SetCurrentView` takes a start and a length, so the length is end minus start. For
        ' example, samples 1000 to 5000 give a length of 4000.
        Me.WaveFormDisplay.SetCurrentView(startSample, endSample - startSample, True)
    End Sub

#End Region

#Region " Other Progress... "

    Private Sub _Progress_CurrentProgressChangedEvent(sender As GaldeLio.Common6.ProgressClass, e As GaldeLio.Common6.ProgressClass.ProgressChangedEventArgs) Handles _Progress.CurrentProgressChangedEvent
        If e Is Nothing Then Return
        ' Throttles redraws: progress values within 0.5 of the last redrawn one are ignored. For
        ' example, after 10, a value of 10.3 is skipped and 10.6 redraws.
        If IsNumberNear(e.NewValue, _LastProgressPercent, 0.5) Then Exit Sub
        _LastProgressPercent = e.NewValue
        Refresh(ProgressProgressBar)
    End Sub

    Public Property Progress As ProgressClass
        Get
            Return _Progress
        End Get
        Private Set(ByVal value As ProgressClass)
            ' When `_Progress` is Nothing, the null-conditional call yields Nothing, which `If`
            ' treats as False, so the new value is still stored.
            If _Progress?.Equals(value) Then Return
            _Progress = value
            NotifyPropertyChanged("Progress")

        End Set
    End Property


    Public Property ProgressVisible As Boolean
        Get
            Return _ProgressVisible
        End Get
        Private Set(ByVal value As Boolean)
            If _ProgressVisible.Equals(value) Then Exit Property
            _ProgressVisible = value
            NotifyPropertyChanged("ProgressVisible")
            Refresh(ThisMediaPreviewView)
        End Set
    End Property

    Public Property IsScanningForGain As Boolean
        Get
            Return _IsScanningForGain
        End Get
        Set(ByVal value As Boolean)
            If _IsScanningForGain.Equals(value) Then Exit Property
            _IsScanningForGain = value
            NotifyPropertyChanged("IsScanningForGain")
        End Set
    End Property

    ''' <summary>
    ''' An empty caption is replaced with the general "updating" resource text. Progress, success
    ''' state and success display are reset before the bar becomes visible.
    ''' </summary>
    Private Sub DisplayProgressBar(progressCaption As String)
        If progressCaption = "" Then progressCaption = My.Resources.GeneralResources.UpdatingText
        Progress.CurrentActionProgress = 0
        Progress.CurrentActionCaption = progressCaption
        Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.None
        Progress.ShowSuccess = False
        ProgressVisible = True
    End Sub

    ''' <summary>
    ''' Hides the bar first, then clears progress, caption and success state, so the next
    ''' `DisplayProgressBar` starts from zero.
    ''' </summary>
    Private Sub HideProgressBar()
        ProgressVisible = False
        Progress.CurrentActionProgress = 0
        Progress.CurrentActionCaption = ""
        Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.None
        Progress.ShowSuccess = False
    End Sub

    Public Property IsLoading As Boolean
        Get
            Return _IsLoading
        End Get
        Private Set(ByVal value As Boolean)
            If _IsLoading.Equals(value) Then Return
            _IsLoading = value
            ' The loading state is copied to `_ViewModel` before notifying, so both sides agree
            ' when bindings re-read it.
            _ViewModel.IsLoading = value
            NotifyPropertyChanged("IsLoading")
            RaiseAllDelegateCommandCanExecutes(Me)
            'Also update all the commands...
            Dim mi = Me.GetType.GetProperties.ToList
            For Each prop In mi
                If prop.PropertyType.IsSubclassOf(GetType(Prism.Commands.DelegateCommandBase)) Then
                    Dim command As DelegateCommandBase = prop.GetValue(Me, Nothing)
                    If command IsNot Nothing Then command.RaiseCanExecuteChanged()
                End If
            Next
        End Set
    End Property

    ''' <summary>
    ''' A predicate that is true whenever the control is not loading.
    ''' </summary>
    Private Function IsNotLoading() As Boolean
        Return Not _IsLoading
    End Function


#End Region

#Region " IsWorking "

    ''' <summary>
    ''' On a real change, notifies bindings and makes all delegate commands re-check whether they
    ''' can run.
    ''' </summary>
    Public Property IsWorking As Boolean
        Get
            Return _IsWorking
        End Get
        Set(ByVal value As Boolean)
            If _IsWorking.Equals(value) Then Exit Property
            _IsWorking = value
            NotifyPropertyChanged("IsWorking")
            RaiseAllDelegateCommandCanExecutes(Me)
        End Set
    End Property

#End Region

End Class
