' Turns timing-editor nudges and waveform mouse gestures on the media preview control into changes
' to intro timings and seeks on the player. Intro nudges move any intro point that matches the old
' value, then, while playing, switch to range play and seek to the nudged point. Holding the right
' button and moving over the waveform scrubs playback and records the last time reached, which the
' button release returns to after pausing. Waveform scanning sets a flag, hands the current item
' to the display on the dispatcher, builds the data on a background thread and then clears the
' flag.
Imports System.IO
Imports GaldeLio.Common6
Imports GaldeLio.MyriadAXWrappers
Imports GaldeLio.MyriadMediaEngineCore6
Imports System.Windows.Threading
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.UI
Imports GaldeLio.MyriadMediaEditorCore6.UI
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.UI


Partial Public Class MediaPreviewView
    Inherits System.Windows.Controls.UserControl

#Region " EVENT HANDLERS "

#Region " TIMING LINES "

    ''' <summary>
    ''' Runs on every nudge: intro points are adjusted only for intro timings with event arguments,
    ''' and the reseek happens only while the transport is playing.
    ''' </summary>
    Private Async Sub MediaTimingEditorControl_NudgePlayTimingEvent(sender As MediaTimingEditorControl, e As MediaTimingEditorControl.NudgePlayTimingEventArgs)
        If sender Is Nothing Then Exit Sub

        If e IsNot Nothing Then
            ' 3.7.2.123030 copy intro start and end together once they have been set, as a change in one usually requires the same change in the other
            If sender.MediaTiming.TimingType = MediaItemTimingPointsEnum.Intro Then
                Dim ts As TimeSpan

                ts = Me.MediaItem.Intro.End
                If ts.Equals(e.OldValue) Then
                    ' When the intro end matches the old value, the end is moved to the new value,
                    ' and the start moves with it only when it also matches the old value.
                    Me.MediaItem.Intro.SetStartAndEnd(If(Me.MediaItem.Intro.Start.Equals(e.OldValue), e.NewValue, Me.MediaItem.Intro.Start), e.NewValue)
                End If

                ' If the block above already moved the start, it no longer equals the old value,
                ' so this only catches a start that matched while the end did not. For example,
                ' with start 0:02, end 0:05 and a nudge from 0:02 to 0:03, only the start becomes
                ' 0:03.
                ts = Me.MediaItem.Intro.Start
                If ts.Equals(e.OldValue) Then
                    Me.MediaItem.Intro.Start = e.NewValue
                End If

                ts = Me.MediaItem.Intro.Middle
                If ts.Equals(e.OldValue) Then
                    Me.MediaItem.Intro.Middle = e.NewValue
                End If

                Me.MediaItem.CheckTimings()
            End If
        End If

        ' The Else branch seeks to the start point for any parameter other than End and Middle.
        If Me.TransportStatus = SmoothEditTransportStatusEnum.Playing Then
            Me.PlayMode = PSQAudioEditorAx.PlayModeEnum.AeRangePlay

            With sender
                Select Case .TimingParam
                    Case TimingParamEnum.End
                        Dim timing As MediaTiming = .MediaTiming.Timing

                        Await Me.SeekToPositionAsync(timing.End)

                    Case TimingParamEnum.Middle
                        Dim timing As MediaTiming = .MediaTiming.Timing

                        Await Me.SeekToPositionAsync(timing.Middle)

                    Case Else
                        Dim timing As MediaTiming = .MediaTiming.Timing

                        Await Me.SeekToPositionAsync(timing.Start)
                End Select

                ' Restarts playback if the seek left the transport stopped.
                If Me.TransportStatus <> SmoothEditTransportStatusEnum.Playing Then
                    Me.PlayPauseToggleAsync()
                End If
            End With
        End If
    End Sub

#End Region


    Private Async Sub WaveFormDisplay_CurrentViewMouseMove(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles WaveFormDisplay.CurrentViewMouseMove
        ' Scrubbing needs the right button held and a player whose status is known.
        If e.RightButton = System.Windows.Input.MouseButtonState.Pressed Then
            If _Player?.State IsNot Nothing AndAlso _Player.State.Status <> MediaPlayerState.StatusEnum.Unknown Then
                'Mouse must be over the waveform to set the seek position
                If TypeOf e Is System.Windows.Input.MouseButtonEventArgs Then
                    Exit Sub
                End If
                'Find mouse point on the waveform

                Dim extension As String
                Try
                    ' Holds the full media location, and only its extension is tested. Any error
                    ' while reading it is ignored and scrubbing carries on.
                    extension = _Player?.State?.MediaItem?.MediaLocation
                    If extension > "" Then
                        If Path.GetExtension(extension).Equals(".opus", StringComparison.InvariantCultureIgnoreCase) Then
                            'this is a fix while we are working out NAudio PlaySegment, Pause, Play issue.
                            Exit Sub
                        End If
                    End If
                Catch ex As Exception

                End Try
                ' The time is the view start plus the mouse fraction of the view width times the
                ' view length. For example, a 10 s start, 20 s length, 400 px width and x = 100
                ' give 10 + 0.25 × 20 = 15 s.
                Dim pos = e.GetPosition(sender)

                'Work position of mouse in terms of time position in the audio data
                Dim ts = WaveFormDisplay.CurrentViewStart + TimeSpan.FromSeconds((pos.X / WaveFormDisplay.ActualWidth) * WaveFormDisplay.CurrentViewLength.TotalSeconds)

                ' Kept for the right-button release, which seeks back to this time.
                _RightMouseDownPosition = ts
                'Seek to that point
                Await _Player.SeekActualPositionAsync(ts, MediaPlayerState.PlayerEventArgs.ActionSourceEnum.Internal)
                ' Starts playback if the seek left the player stopped, so dragging plays audio
                ' from the cursor.
                If _Player.State.IsPlaying = False Then
                    'Start Playing
                    Await _Player.PlayAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.User)
                End If
            End If
        End If

    End Sub

    Private Async Sub WaveFormDisplay_CurrentViewMouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles WaveFormDisplay.CurrentViewMouseUp
        ' The recorded position is not cleared here, so any later right release while playing
        ' returns to the last scrubbed time.
        If e.ChangedButton = System.Windows.Input.MouseButton.Right Then
            'Right button up
            'If we are playing AND If the cursor was moved, 
            'AND IF Last right mouse click was recorded,
            If _Player.State.IsPlaying AndAlso _RightMouseDownPosition IsNot Nothing Then
                'Pause
                Await _Player.PauseAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.User)
                'Move to coords
                Await _Player.SeekActualPositionAsync(_RightMouseDownPosition.Value, MediaPlayerState.PlayerEventArgs.ActionSourceEnum.User)
            End If
        End If

    End Sub


    Private Async Sub WaveFormDisplay_HighlightChangingStarted(sender As WaveformDisplay, e As WaveformDisplay.SampleRangeChangedEventArgs) Handles WaveFormDisplay.HighlightChangingStarted
        If Not _Player.State.Status = MediaPlayerState.StatusEnum.Unknown Then
            If Me.WaveFormDisplay?.PeakFile Is Nothing Then Exit Sub
            ' Without samples, the ratio below would divide by zero.
            If Me.WaveFormDisplay.PeakFile.CurrentHeader.AudioNumberSamples = 0 Then Exit Sub

            Dim ts = _Player.State.MediaItem.TotalLength
            ' The first highlighted sample's share of all samples scales the item length. For
            ' example, sample 1,102,500 of 4,410,000 in a 180 s item gives 45 s.
            Dim seconds As Double = ts.TotalSeconds * (e.FirstSample / Me.WaveFormDisplay.PeakFile.CurrentHeader.AudioNumberSamples)

            Await _Player.SeekActualPositionAsync(TimeSpan.FromSeconds(seconds), MediaPlayerState.PlayerEventArgs.ActionSourceEnum.Internal)

        End If
    End Sub

    ''' <summary>
    ''' Starts a scan in non-silent mode without awaiting it.
    ''' </summary>
    Private Overloads Async Sub ScanWaveform()
        Await ScanWaveformAsync(False)
    End Sub

    Private Overloads Async Function ScanWaveformAsync(ByVal silentMode As Boolean) As Task
        _ScanningWaveform = True
        ' The display's item is set on the UI thread before the data is built.
        Await Me.Dispatcher.BeginInvoke(Sub()
                                            Me.WaveFormMediaItem = Me.MediaItem
                                        End Sub)

        Dim thing As Boolean = Await Task.Run(Function()
                                                  ' Builds the data on a thread-pool thread, keeping
                                                  ' the UI thread free.
                                                  Me.CreateData()

                                                  Return True
                                              End Function)

        _ScanningWaveform = False
        ' Clears the flag again from the UI thread after the direct reset above.
        Await Me.Dispatcher.InvokeAsync(Sub()
                                            _ScanningWaveform = False
                                        End Sub)

    End Function

#End Region

End Class
