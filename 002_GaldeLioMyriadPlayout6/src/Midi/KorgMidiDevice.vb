' Drives a Korg MIDI control surface for the playout engine. SetupButtonsAsync maps up to six
' media players onto the highest-numbered of eight strip channels, registers player-select,
' recorder, QAE and hung buttons by controller number, and switches their LEDs off. Incoming
' control-change messages go either to the per-strip channel objects or, for controllers 32 and
' above, to the registered buttons, whose press and release actions fire through TriggerItemEvent,
' optionally after a cancellable safety delay. LED feedback comes back through
' SetStatusDisplayLine, which writes only when a button's stored LED state changes. ShutdownAsync
' closes input first, blanks the LEDs, then closes output.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Control
Imports NAudio.Midi
Imports GaldeLio.MyriadPlayoutCore6.Hardware
Imports GaldeLio.MyriadPlayoutCore6.Hardware.Devices
Imports GaldeLio.HardCoreClient6
Imports System.Threading

Namespace Midi
    ''' <summary>
    ''' Korg-specific MidiDeviceBase that works through the base fields _MidiIn, _MidiOut, _Buttons,
    ''' _MidiDeviceChannels and the two semaphores.
    ''' </summary>
    Public Class KorgMidiDevice
        Inherits MidiDeviceBase

#Region "Event Handlers"

        Private Sub MidiInDeviceErrorReceived(ByVal sender As Object, ByVal e As MidiInMessageEventArgs)
        End Sub

#End Region

#Region "Overrides"

        'Sets the button LED status
        Protected Overrides Sub SetStatusDisplayLine(ByVal line As OtherDeviceBase.StatusDisplayLine, ByVal newState As HardwareLineStateEnum, ByVal pulseDuration As TimeSpan)

            Dim atem As MidiButton, ledControlMsg As ControlChangeEvent

            'Confirm the midi device exists
            If If(_MidiOut Is Nothing, True, If(line?.DeviceLine Is Nothing, True, False)) Then Exit Sub

            Try
                'Process the up to 2 LED LCD display lines allocated to the button
                With line
                    'Confirm parameters
                    If Not ModGeneral.IsInRange(.DisplayReference, 0, 1) Then Exit Sub
                    atem = TryCast(.DeviceLine, MidiButton)
                    If atem Is Nothing Then Exit Sub
                    'Set the status and cast to the correct object type so we can acces the NoteNumber property
                    With atem
                        'Update and trigger the status display
                        If .LedStates(line.DisplayReference) <> newState Then
                            .LedStates(line.DisplayReference) = newState

                            'Write changes to the midi device
                            Select Case newState
                                Case HardwareLineStateEnum.Off
                                    'LED Solid OFF midi message
                                    ledControlMsg = New ControlChangeEvent(0, 16, .NoteNumber, 0)
                                    SendMidiMessage(ledControlMsg)
                                Case HardwareLineStateEnum.OnFlash
                                    'LED FLASH midi message
                                    ledControlMsg = New ControlChangeEvent(0, 16, .NoteNumber, 1)
                                    SendMidiMessage(ledControlMsg)
                                ' Any state other than Off and OnFlash is shown as a steady LED.
                                Case Else
                                    'LED Steady on 
                                    ledControlMsg = New ControlChangeEvent(0, 16, .NoteNumber, 127)
                                    SendMidiMessage(ledControlMsg)
                            End Select
                        End If
                    End With
                End With
            Catch ex As Exception
                ReportError("updating the Midi device display during SetStatusDisplayLine", ex, True)
            End Try

        End Sub

        'To setup the button
        Friend Async Overrides Function SetupButtonsAsync(ByVal clearLeds As Boolean) As Task

            Dim qaeControlButton As MidiButton, hungButton As MidiButton
            Dim selectPlayerState As ControlChangeEvent, recorderControlState As ControlChangeEvent, qaeControlState As ControlChangeEvent, hungState As ControlChangeEvent

            '***** Clear the selected channels LEDs *****
            StatusDisplayLines.Clear()
            ' At most six players get strips; for example, with 10 players only players 1 to 6 are
            ' mapped.
            Dim _playerss As Integer = ModGeneral.Min(_MediaEngine.MediaPlayers.NumberPlayers, 6)

            '***** clear all channels *****
            Dim lowest_channel As Integer = (8 - _playerss) + 1
            ' Awaited so this fixed SysEx block is sent before any per-channel LED message below;
            ' its content does not depend on the player count.
            Await SendBytesAsync(New Byte() {&HF0, &H42, &H40, &H0, &H1, &H13, &H0, &H0, &H0, &H1, &HF7})

            '***** Setup Channels *****
            _MidiDeviceChannels = New List(Of MidiDeviceChannel)

            ' Players occupy the rightmost strips: lowest_channel = 8 - players + 1, so with 4
            ' players it is 5, strips 5 to 8 carry players 1 to 4, and strips 1 to 4 stay
            ' unmapped.
            For ch As Integer = 1 To 8

                'set channel for each of the players active, leaving the rest unmapped
                Dim channelPlayer As MediaPlayerBase = Nothing

                If (ch >= lowest_channel) Then

                    ' Converts the strip number to a 1-based player number; with lowest_channel 5,
                    ' strip 7 gives 7 - 5 + 1 = 3.
                    Dim player As Integer = ch - lowest_channel + 1
                    channelPlayer = _MediaEngine.MediaPlayers.Players(player)

                    'set the player select button
                    Dim midiChannelButton As MidiButton = New MidiButton(32 + ch - 1)
                    midiChannelButton.Actions = New OtherDeviceLineActions(New PlayerControl(PlayerControl.ActionEnum.SelectPlayer, player))
                    ' _Buttons is keyed by controller number, which is how
                    ' MidiInDeviceMessageReceived finds the button for an incoming control change;
                    ' strip buttons use controllers 32 to 39.
                    _Buttons.Add(midiChannelButton.NoteNumber, midiChannelButton)

                    Dim selectPlayerStatus As PlayerStatus = New PlayerStatus(PlayerStatus.DisplayEnum.PlayerState, player)
                    ' Display reference 0 ties the player's state to the button's first LED slot,
                    ' which SetStatusDisplayLine updates.
                    AddStatusDisplayLine(New OtherDeviceBase.StatusDisplayLine(Me, selectPlayerStatus, midiChannelButton, 0))
                End If

                ' Every one of the eight strips gets a MidiDeviceChannel, with Nothing as the
                ' player when unmapped, so the list keeps eight entries and rotary controllers 0
                ' to 7 can index it directly.
                _MidiDeviceChannels.Add(New MidiDeviceChannel(Me, ch, channelPlayer, _Device.DeviceType))

                ' The LED of every strip button, mapped or not, is switched off here.
                selectPlayerState = New ControlChangeEvent(0, 16, 32 + ch - 1, 0)
                Await SendMidiMessageAsync(selectPlayerState)

            Next

            '***** Setup Recorder Control *****
            Dim recorderButton As New MidiButton(45)
            With recorderButton
                .Actions = New OtherDeviceLineActions(New RecorderControl(RecorderControl.ActionEnum.SelectRecorder))
            End With
            ' Recorder, QAE and hung buttons sit on fixed controllers 45, 41 and 42, outside the
            ' 32 to 39 strip range, so their keys do not collide with the strip buttons.
            _Buttons.Add(recorderButton.NoteNumber, recorderButton)
            AddStatusDisplayLine(New OtherDeviceBase.StatusDisplayLine(Me, New RecorderStatus With {.Display = RecorderStatus.DisplayEnum.RecorderStateName}, recorderButton, 0))

            recorderControlState = New ControlChangeEvent(0, 16, recorderButton.NoteNumber, 0)
            Await SendMidiMessageAsync(recorderControlState)

            '***** Setup Qae Control *****
            qaeControlButton = New MidiButton(41)
            With qaeControlButton
                .Actions = New OtherDeviceLineActions(New QaeControl(QaeControl.ActionEnum.SelectQae))
            End With
            _Buttons.Add(qaeControlButton.NoteNumber, qaeControlButton)
            AddStatusDisplayLine(New OtherDeviceBase.StatusDisplayLine(Me, New QaeStatus(QaeStatus.DisplayEnum.QaeState, -1), qaeControlButton, 0))

            qaeControlState = New ControlChangeEvent(0, 16, qaeControlButton.NoteNumber, 0)
            Await SendMidiMessageAsync(qaeControlState)

            'Setup Hung
            hungButton = New MidiButton(42)
            With hungButton
                .Actions = New OtherDeviceLineActions(New QaeControl(QaeControl.ActionEnum.SetHung))
            End With
            _Buttons.Add(hungButton.NoteNumber, hungButton)
            AddStatusDisplayLine(New OtherDeviceBase.StatusDisplayLine(Me, New QaeStatus(QaeStatus.DisplayEnum.Hung, -1), hungButton, 0))

            hungState = New ControlChangeEvent(0, 16, hungButton.NoteNumber, 0)
            Await SendMidiMessageAsync(hungState)

        End Function

        'Sends a SysEx buffer message
        Friend Async Overrides Function SendSysexAsync(ByVal message() As Byte) As Task
            ' Bounds the wait for the send semaphore: if a previous send still holds it after 750
            ' ms, this message is dropped without being sent.
            Dim delayMs As Integer = 750

            'Confirm Midi Device available
            If _MidiOut Is Nothing Then Exit Function

            'Wait for previous Midi message to send
            If Await _SendMessageSemaphoreSlim.WaitAsync(delayMs) Then
                ' Header, caller body and the closing F7 go out as three separate buffers, so
                ' message must hold only the body; holding the semaphore keeps other sends that
                ' wait on it from landing between the three parts, and the empty Catch still lets
                ' Finally release it.
                Try
                    'Send Header and start message byte
                    _MidiOut.SendBuffer(New Byte() {&HF0, &H0, &H0, &H66, &H14, &H12})

                    'Send rest of message
                    _MidiOut.SendBuffer(message)

                    'send end of message byte
                    _MidiOut.SendBuffer(New Byte() {&HF7})

                Catch ex As Exception
                Finally
                    'Release the ready to send semaphore
                    _SendMessageSemaphoreSlim.Release()
                End Try
            End If

        End Function

        'Handles incoming Midi instructions
        Protected Overrides Async Sub MidiInDeviceMessageReceived(ByVal sender As Object, ByVal e As MidiInMessageEventArgs)
            ' msgEs carries the pressed state of a key message into the button handling below.
            Dim ctrlMsg As ControlChangeEvent, msgEs As Boolean
            Dim controllerNumber As Integer? = Nothing

            'Set paramerers for control change event
            If TypeOf e.MidiEvent Is ControlChangeEvent Then
                ctrlMsg = DirectCast(e.MidiEvent, ControlChangeEvent)
                ' Controllers 0 to 7 are the rotary controls, one per strip, indexing
                ' _MidiDeviceChannels from 0; controllers 8 to 31 leave controllerNumber empty and
                ' are ignored.
                If (ctrlMsg.Controller >= 0 AndAlso ctrlMsg.Controller <= 7) Then
                    '***** Rotate Control *****
                    _MidiDeviceChannels(ctrlMsg.Controller).FaderPositionChanged(e.MidiEvent)
                ElseIf (ctrlMsg.Controller >= 32) Then
                    '***** Key press *****
                    controllerNumber = CInt(ctrlMsg.Controller)
                    ' Any nonzero value counts as pressed and zero as released; for example, 127
                    ' is a press and 0 a release.
                    msgEs = ctrlMsg.ControllerValue <> 0
                End If
            End If

            If controllerNumber.HasValue Then
                'After setting the button press state wait for the button to process its status
                Dim isReady As Boolean = Await _ProcessingMessageSemaphore.WaitAsync(750)
                Try
                    Try
                        'Trigger button action
                        Dim button As MidiButton = Nothing
                        If _Buttons.TryGetValue(controllerNumber.Value, button) Then
                            With button
                                ' Messages repeating the button's current pressed state are
                                ' ignored, so actions run only on transitions.
                                If msgEs <> .IsPressed Then
                                    Append(String.Format("Midi: Change: {0},pressed:{1}", .NoteNumber, msgEs), DebugMode.Hardware, DebugIndent.None)
                                    .IsPressed = msgEs
                                    If .Actions IsNot Nothing Then
                                        Dim actions As OtherDeviceLineActions = .Actions
                                        If msgEs Then
                                            ' PressActionIsActive blocks a second press action
                                            ' until a release clears it.
                                            If actions.PressActionAssignment IsNot Nothing AndAlso Not actions.PressActionIsActive Then
                                                actions.PressActionIsActive = True
                                                If actions.UseDelayedAction Then
                                                    'Trigger the press action after the safety delay unless released first
                                                    actions.CancelDelayTrigger()
                                                    actions.DelayTriggerCts = New CancellationTokenSource()
                                                    Dim token As CancellationToken = actions.DelayTriggerCts.Token
                                                    ' The delay runs on a separate task so the handler
                                                    ' returns at once; a release before
                                                    ' MIDI_SAFETY_DELAY elapses cancels the token, and
                                                    ' the press action never fires.
                                                    Task.Run(Async Function()
                                                                 Try
                                                                     Await Task.Delay(MIDI_SAFETY_DELAY, token)
                                                                 Catch ex As TaskCanceledException
                                                                     Exit Function
                                                                 Catch ex As Exception
                                                                     Exit Function
                                                                 End Try
                                                                 ' Checked again after the delay because a release
                                                                 ' can cancel between the delay ending and this
                                                                 ' point.
                                                                 If Not token.IsCancellationRequested Then
                                                                     Append(String.Format("XKeys: Delayed PressActionAssignment '{0}'", actions.PressActionAssignment.ToString()), DebugMode.Hardware, DebugIndent.None)
                                                                     Try
                                                                         TriggerItemEvent(actions.PressActionAssignment, msgEs, String.Format("Midi({0})", button.NoteNumber))
                                                                     Catch ex As Exception
                                                                         ReportError("delay triggering the PressActionAssignment event", ex, True)
                                                                     End Try
                                                                 End If
                                                             End Function, token)
                                                Else
                                                    Append(String.Format("XKeys: PressActionAssignment '{0}'", actions.PressActionAssignment.ToString()), DebugMode.Hardware, DebugIndent.None)
                                                    Try
                                                        TriggerItemEvent(actions.PressActionAssignment, msgEs, String.Format("Midi({0})", button.NoteNumber))
                                                    Catch ex As Exception
                                                        ReportError("triggering the PressActionAssignment event", ex, True)
                                                    End Try
                                                End If
                                            End If
                                            ' Re-arming the release action on every press lets the
                                            ' next release fire it once.
                                            actions.ReleaseActionIsActive = False
                                        Else
                                            ' Releasing cancels a pending delayed press, so a tap
                                            ' shorter than MIDI_SAFETY_DELAY triggers no press
                                            ' action.
                                            actions.CancelDelayTrigger()
                                            ' Clearing the flag lets the next press fire its
                                            ' action again.
                                            actions.PressActionIsActive = False
                                            If actions.ReleaseActionAssignment IsNot Nothing AndAlso Not actions.ReleaseActionIsActive Then
                                                actions.ReleaseActionIsActive = True
                                                Append(String.Format("XKeys: ReleaseActionAssignment '{0}'", actions.ReleaseActionAssignment.ToString()), DebugMode.Hardware, DebugIndent.None)
                                                Try
                                                    TriggerItemEvent(actions.ReleaseActionAssignment, msgEs, String.Format("Midi({0})", button.NoteNumber))
                                                Catch ex As Exception
                                                    ReportError("triggering the ReleaseActionAssignment event", ex, True)
                                                End Try
                                            End If
                                        End If
                                    End If
                                End If
                            End With
                        End If

                    Catch ex As Exception
                    End Try
                Finally
                    'Release the ready semaphore
                    If isReady Then _ProcessingMessageSemaphore.Release()
                End Try
            ElseIf TypeOf e.MidiEvent Is NoteEvent Then
                'Midi button press
            ElseIf TypeOf e.MidiEvent Is PitchWheelChangeEvent AndAlso ModGeneral.IsInRange(e.MidiEvent.Channel, 1, _MidiDeviceChannels.Count) Then
                '***** Pitch Wheel/Fader *****
                _MidiDeviceChannels(e.MidiEvent.Channel - 1).FaderPositionChanged(e.MidiEvent)
            End If

        End Sub

        ''' <summary>
        ''' Delegates to the four-parameter StartupAsync overload, passing Nothing for the last two
        ''' arguments.
        ''' </summary>
        Public Overrides Async Function StartupAsync(device As MidiManager.SupportedMidiDevice, silentMode As Boolean) As Task(Of Boolean)
            Return Await StartupAsync(device, silentMode, Nothing, Nothing)
        End Function

        'Used to shutdown the Midi device
        Public Overrides Async Function ShutdownAsync() As Task

            EnterMethod2(DebugMode.Hardware, "", "ShutdownAsync", "D:\Developer\Repos\MyriadPlayout6\MyriadPlayout6\ExternalConnections\Midi\KorgMidiDevice.vb", 463)

            'Signal that the device is going down so don't consume resources
            _ShuttingDown = True

            'Make sure the Midi device input is stopped
            If _MidiIn IsNot Nothing Then
                ' Input is stopped before the LEDs are blanked, so no new button message runs
                ' while output is being torn down.
                Try
                    _MidiIn.Stop()
                    _MidiIn.Dispose()
                    _MidiIn = Nothing
                Catch ex As Exception
                Finally
                    ' Cleared in Finally too, so the field is Nothing even if Stop or Dispose
                    ' throws.
                    _MidiIn = Nothing
                End Try
            End If

            'Make sure the Midi device output is stopped
            If _MidiOut IsNot Nothing Then
                'Set all the device status lines to blank
                For Each line As OtherDeviceBase.StatusDisplayLine In StatusDisplayLines
                    ' Forces each line to Off; SetStatusDisplayLine sends only for lines whose
                    ' stored state is not already Off.
                    SetStatusDisplayLine(line, HardwareLineStateEnum.Off, TimeSpan.Zero)
                Next
                ' Pauses 125 ms between sending the LED-off messages and closing the output port.
                Await Task.Delay(125)

                Try
                    _MidiOut.Close()
                    _MidiOut.Dispose()
                    _MidiOut = Nothing
                Catch ex As Exception
                Finally
                    ' Cleared in Finally too, so the field is Nothing even if Close or Dispose
                    ' throws.
                    _MidiOut = Nothing
                End Try
            End If

            ' _ShuttingDown is reset here, so it stays true only while this method runs.
            _ShuttingDown = False
            ExitMethod2(DebugMode.Hardware, "", "ShutdownAsync", "D:\Developer\Repos\MyriadPlayout6\MyriadPlayout6\ExternalConnections\Midi\KorgMidiDevice.vb", 505)
        End Function

#End Region

        ''' <summary>
        ''' Builds the device from the media engine; ports, buttons and channels are set up later,
        ''' by startup and SetupButtonsAsync.
        ''' </summary>
        Public Sub New(ByVal mediaEngine As MediaEngine)
            MyBase.New(mediaEngine)
        End Sub

    End Class

End Namespace
