' Drives a MIDI control surface for the playout engine: faders follow player volumes, buttons
' trigger player, recorder, favourite and folder-navigation actions, button LEDs mirror status,
' and per-channel LCD strips are written through sysex. SetupButtonsAsync fills the _Buttons note
' table and the _MidiDeviceChannels list. MidiInDeviceMessageReceived and MoveFaderAsync read
' those structures, so setup must run before input or fader moves can reach a channel. Outgoing
' messages pass through _SendMessageSemaphoreSlim, and incoming button handling is serialised by
' _ProcessingMessageSemaphore. ShutdownAsync stops input first, then darkens LEDs, zeroes faders
' and blanks the LCDs before closing output.
Imports System.Text.RegularExpressions
Imports System.Threading
Imports GaldeLio.HardCoreClient6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayout6.UI
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.UI

Imports NAudio.Midi

Namespace Midi
Public Class XTouchMidiDevice
	Inherits MidiDeviceBase

	''' <summary>
	''' When True, PFL buttons use notes from 0 and a second row of solo buttons uses notes from 24;
	''' when False, PFL buttons use notes from 24 and no solo buttons are created.
	''' </summary>
	Private _IsXTouchCompact As Boolean


	Public Sub New(mediaEngine As MediaEngine)

		MyBase.New(mediaEngine)

	End Sub

	Private Sub MidiInDeviceErrorReceived(sender As Object, e As NAudio.Midi.MidiInMessageEventArgs)
	End Sub


	Protected Overrides Sub SetStatusDisplayLine(line As Hardware.OtherDeviceBase.StatusDisplayLine, newState As HardwareLineStateEnum, pulseDuration As TimeSpan)

		If _MidiOut Is Nothing Then
			Return
		End If
		If line?.DeviceLine Is Nothing Then
			Return
		End If
		Try
			With line
				' Only display references in the 0–1 range are handled, because LedStates is
				' indexed by this value.
				If Not IsInRange(.DisplayReference, 0, 1) Then
					Return
				End If
				Dim button As MidiButton
				button = TryCast(.DeviceLine, MidiButton)
				If button Is Nothing Then
					Return
				End If
				With button
					' LedStates caches the last state sent per reference, so a repeated state
					' sends no MIDI traffic.
					If .LedStates(line.DisplayReference) = newState Then
						Return
					End If
					.LedStates(line.DisplayReference) = newState
					' The state is encoded in the note velocity: 0 for off, 1 for flashing, and
					' 127 for any other state.
					Select Case newState
						Case HardwareLineStateEnum.Off
							Dim offMsg = New NAudio.Midi.NoteOnEvent(0, 1, .NoteNumber, 0, 100)
							SendMidiMessage(offMsg)
						Case HardwareLineStateEnum.Flashing
							Dim offMsg = New NAudio.Midi.NoteOnEvent(0, 1, .NoteNumber, 1, 100)
							SendMidiMessage(offMsg)
						Case Else
							Dim onMsg = New NAudio.Midi.NoteOnEvent(0, 1, .NoteNumber, 127, 50)
							SendMidiMessage(onMsg)
					End Select
				End With
			End With
		Catch ex As Exception
			ReportError("updating the Midi device display during SetStatusDisplayLine", ex, True)
		End Try
	End Sub

	Public Overrides Async Function MoveFaderAsync(channel As Integer, newVolume As Single) As Task
		' Converts a 0–100 percentage to the 14-bit pitch-wheel range. For example, 50 gives
		' 8191.5, which Integer conversion rounds to 8192.
		Dim midiVolume As Integer = 16383 * (newVolume / 100)
		Dim ch As MidiDeviceChannel = Nothing
		' Stays at -1 when the channel is outside the list, so the fader message is still sent but
		' nothing is cached.
		Dim currentVolume As Single = -1
		Dim aChannel As Integer = channel
		If IsInRange(aChannel, 1, _MidiDeviceChannels.Count) Then
			ch = _MidiDeviceChannels(aChannel - 1)
			currentVolume = ch.LastSentFaderPosition
		End If

		' LastSentFaderPosition holds the raw 14-bit value. A target within 1 of it is treated as
		' unchanged, which stops fader echo loops and duplicate sends.
		If IsNumberNear(midiVolume, currentVolume, 1) Then
			Return
		End If
		If ch IsNot Nothing Then
			ch.LastSentFaderPosition = midiVolume
		End If


		' The MIDI channel number is used directly as the fader index.
		Dim faderMessage = New PitchWheelChangeEvent(0, channel, midiVolume)
		Await SendMidiMessageAsync(faderMessage)

	End Function

	Friend Overrides Async Function SetupButtonsAsync(clearLeds As Boolean) As Task
		' Status lines are rebuilt from scratch here, while _Buttons is only added to, so each
		' note number must be unique across the whole layout.
		StatusDisplayLines.Clear()
		Dim adds = Min(_MediaEngine.MediaPlayers.NumberPlayers, 6)
		' Players are right-aligned on the eight strips. For example, with 4 players
		' firstFaderChannel is 5, so strips 5–8 control players 1–4 and strips 1–4 get no player.
		' Capping at 6 players leaves strips 1 and 2 always without one.
		Dim firstFaderChannel = (8 - adds) + 1
		_MidiDeviceChannels = New List(Of MidiDeviceChannel)
		'Code for Max 8 players
		For ch = 1 To 8

			Dim player As MediaPlayerBase = Nothing

			If ch >= firstFaderChannel Then
				Dim playerNumber = ch - firstFaderChannel + 1
				player = _MediaEngine.MediaPlayers.Players(playerNumber)
				Dim basenotenumber = If(_IsXTouchCompact, 0, 24)

				Dim pfl As New MidiButton(basenotenumber + ch - 1) With {
					.Actions = New Hardware.OtherDeviceLineActions(New Hardware.PlayerControl(Hardware.PlayerControl.ActionEnum.TogglePfl, playerNumber))}
				_Buttons.Add(pfl.NoteNumber, pfl)

				Dim flStatus As New Hardware.PlayerStatus(Hardware.PlayerStatus.DisplayEnum.Pfl, playerNumber)
				AddStatusDisplayLine(New Hardware.OtherDeviceBase.StatusDisplayLine(Me, flStatus, pfl, 0))

				If _IsXTouchCompact Then
					Dim solo As New MidiButton(24 + ch - 1) With {
					.Actions = New Hardware.OtherDeviceLineActions(New Hardware.PlayerControl(Hardware.PlayerControl.ActionEnum.ToggleSolo, playerNumber))}
					_Buttons.Add(solo.NoteNumber, solo)

					Dim soloStatus As New Hardware.PlayerStatus(Hardware.PlayerStatus.DisplayEnum.Solo, playerNumber)
					AddStatusDisplayLine(New Hardware.OtherDeviceBase.StatusDisplayLine(Me, soloStatus, solo, 0))
				End If

			End If

			'Assign the midi channel to the player it will control, or nothing if no player
			_MidiDeviceChannels.Add(New MidiDeviceChannel(Me, ch, player, _Device.DeviceType))
			' Turns off the LED on note 24+ch-1 and resets the fader to zero for every strip,
			' whether or not it has a player.
			Await SendMidiMessageAsync(New NAudio.Midi.NoteOnEvent(0, 1, 24 + ch - 1, 0, 100))
			Await SendMidiMessageAsync(New PitchWheelChangeEvent(0, ch, 0))

			Dim playerReference = ""
			If player IsNot Nothing Then
				playerReference = "MYR-" & player.Reference.ToString()
				' Centres the label within the 7-character strip. For example, "MYR-3" has length
				' 5, so PadLeft(3.5 + 2.5 = 6) gives " MYR-3", which SetLcdDisplayASync then
				' right-pads to 7.
				playerReference = playerReference.PadLeft(3.5 + playerReference.Length / 2)
			End If
			Await SetLcdDisplayASync(ch, 1, playerReference)
			Await SetLcdDisplayASync(ch, 2, "")
		Next

		'Utility section test
		Dim recBtn As New MidiButton(600 - 505) 'Blue button, located 1 screen to the left of default center.
		With recBtn
			.Actions = New Hardware.OtherDeviceLineActions(New Hardware.RecorderControl(Hardware.RecorderControl.ActionEnum.Record))
		End With
		_Buttons.Add(recBtn.NoteNumber, recBtn)
		Dim recStatus As New Hardware.RecorderStatus With {.Display = Hardware.RecorderStatus.DisplayEnum.RecStatus}
		AddStatusDisplayLine(New Hardware.OtherDeviceBase.StatusDisplayLine(Me, recStatus, recBtn, 0))

		For f = 1 To 8
			' Favourites 1–8 occupy notes 54–61. Each LED is cleared before the button is
			' registered.
			Dim favBtn As MidiButton = New MidiButton(54 + f - 1)
			With favBtn
				Await SendMidiMessageAsync(New NAudio.Midi.NoteOnEvent(0, 1, .NoteNumber, 0, 100))
				.Actions = New Hardware.OtherDeviceLineActions(New Hardware.FavouriteControl With {.FavouriteIndex = f})
				_Buttons.Add(.NoteNumber, favBtn)

				Dim favStatus As New Hardware.FavouriteStatus(Hardware.FavouriteStatus.DisplayEnum.PlayerNameTop, f)
				AddStatusDisplayLine(New Hardware.OtherDeviceBase.StatusDisplayLine(Me, favStatus, favBtn, 0))

			End With
		Next

		Dim qae As New MidiButton(94) 'Orange button, located 1 screen to the left of default center.
		With qae
			.Actions = New Hardware.OtherDeviceLineActions(New Hardware.QaeControl(Hardware.QaeControl.ActionEnum.NextFolder))
		End With
		_Buttons.Add(qae.NoteNumber, qae)

		AddStatusDisplayLine(New Hardware.OtherDeviceBase.StatusDisplayLine(Me, New Hardware.QaeStatus(Hardware.QaeStatus.DisplayEnum.IconTop, -1), qae, 0))

		Dim qaePrevious As New MidiButton(93) 'Orange button, located 1 screen to the left of default center.
		With qaePrevious
			.Actions = New Hardware.OtherDeviceLineActions(New Hardware.QaeControl(Hardware.QaeControl.ActionEnum.PreviousFolder))
		End With
		_Buttons.Add(qaePrevious.NoteNumber, qaePrevious)

		AddStatusDisplayLine(New Hardware.OtherDeviceBase.StatusDisplayLine(Me, New Hardware.QaeStatus(Hardware.QaeStatus.DisplayEnum.IconBottom, -1), qaePrevious, 0))

	End Function

	Friend Overrides Async Function SendSysexAsync(message As Byte()) As Task
		If _MidiOut Is Nothing Then
			Return
		End If
		' Waits at most 750 ms for the send lock and silently drops the message on timeout.
		' Holding the lock across the three writes keeps other holders of the same semaphore from
		' inserting bytes between the header, the body and the terminator.
		If Not Await _SendMessageSemaphoreSlim.WaitAsync(750) Then
			Return
		End If

		Try
			_MidiOut.SendBuffer({&HF0, &H0, &H0, &H66, &H14, &H12}) 'Sysex start
			_MidiOut.SendBuffer(message) 'The Message
			_MidiOut.SendBuffer({&HF7}) 'Sysex end
		Catch ex As Exception
			'Do nothing for now.
		Finally
			' Released in Finally so that a failed write cannot leave every later send timing out.
			_SendMessageSemaphoreSlim.Release()
		End Try

	End Function

	Friend Overrides Async Function SetLcdDisplayASync(channelNumber As Integer, rowNumber As Integer, message As String) As Task
		'Second Line text starts at hex38 + 7 for each channel
		'First Line text starts at hex00 + 7 for each channel
		If _MidiOut Is Nothing Then
			Return
		End If
		' Each strip is 7 characters wide, so the offset advances by 7 per channel. For example,
		' channel 3 row 1 gives 14 and channel 3 row 2 gives 56 + 14 = 70. For channels 1–8 the
		' value stays below 128, so the ASCII encoding below keeps it intact.
		Dim headerByte As Byte = IIf(rowNumber = 2, &H38, &H0) + (channelNumber - 1) * 7
		If message Is Nothing Then message = ""
		'delete unsupported characters
		message = Regex.Replace(message, "[^0-9a-zA-Z\- ]+", "")
		'Limit string to 7 characters, this is what will fit on the X-Touch screens.
		message = message.Substring(0, Math.Min(7, message.Length))
		'Add the header byte in front of the padded text.
		message = Chr(headerByte) & message.PadRight(7, " "c)
		' The payload is always one offset byte followed by exactly 7 characters.
		Await SendSysexAsync(System.Text.Encoding.ASCII.GetBytes(message))

	End Function

	Protected Overrides Async Sub MidiInDeviceMessageReceived(sender As Object, e As NAudio.Midi.MidiInMessageEventArgs)
		Dim isNoteOn As Boolean
		Dim noteNumber As Integer? = Nothing

		If TypeOf e.MidiEvent Is NoteEvent Then
			With DirectCast(e.MidiEvent, NoteEvent)
				noteNumber = .NoteNumber
				' Note-off events are NoteEvent but not NoteOnEvent, so they are treated as
				' releases.
				isNoteOn = TypeOf e.MidiEvent Is NoteOnEvent
			End With
		ElseIf TypeOf e.MidiEvent Is PitchWheelChangeEvent Then
			' A pitch-wheel channel outside the configured strips is ignored rather than indexed.
			If IsInRange(e.MidiEvent.Channel, 1, _MidiDeviceChannels.Count) Then
				_MidiDeviceChannels(e.MidiEvent.Channel - 1).FaderPositionChanged(e.MidiEvent)
			End If
		ElseIf TypeOf e.MidiEvent Is ControlChangeEvent Then
			With DirectCast(e.MidiEvent, ControlChangeEvent)
				If .Controller = CType(60, MidiController) Then
					Dim jogValue As Integer = .ControllerValue
					Console.WriteLine(jogValue)
					' For controller 60, value 1 jogs forward and 65 jogs backward. Other non-zero
					' values do nothing, and 0 drops the current shuttle handler so the next
					' movement looks up a new target.
					If jogValue <> 0 Then
						Try
							Dim jogTarget As IJogable = Nothing
							' Falls back to asking the application for the current joggable item
							' when no shuttle handler is held or its target can no longer be
							' obtained.
							If _CurrentShuttleHandler Is Nothing OrElse Not _CurrentShuttleHandler.TryGetTarget(jogTarget) Then
								jogTarget = Await DesktopAppShared.GetJoggableItemAsync()
							End If
							If jogTarget IsNot Nothing Then
								Select Case jogValue
									Case 0
									Case 1
										' The jog runs on the thread pool without being awaited,
										' so the MIDI input callback returns immediately.
										Task.Run(Sub() jogTarget.DoJog(IJogable.JogDirection.Forward))
									Case 65
										Task.Run(Sub() jogTarget.DoJog(IJogable.JogDirection.Backward))
								End Select
							End If
						Catch ex As Exception
						End Try
					ElseIf jogValue = 0 Then
						_CurrentShuttleHandler = Nothing
					End If
				End If
			End With
		End If

		If noteNumber.HasValue Then
			' Waits up to 750 ms for the processing lock but continues even without it. The
			' Finally block releases only when the lock was actually acquired.
			Dim gotLock As Boolean = Await _ProcessingMessageSemaphore.WaitAsync(750)
			Try
				Dim button As MidiButton = Nothing
				If _Buttons.TryGetValue(noteNumber.Value, button) Then
					With button
						' Acting only on a change of IsPressed ignores repeated presses or
						' releases for the same button.
						If isNoteOn <> .IsPressed Then
							Append($"Midi: Change: {.NoteNumber},pressed:{isNoteOn}", DebugMode.Hardware, DebugIndent.None)
							.IsPressed = isNoteOn
							If .Actions IsNot Nothing Then
								Dim actions = .Actions
								If isNoteOn Then
									' PressActionIsActive makes the press action fire once per
									' press. Resetting ReleaseActionIsActive afterwards lets the
									' next release fire.
									If actions.PressActionAssignment IsNot Nothing AndAlso Not actions.PressActionIsActive Then
										actions.PressActionIsActive = True
										If actions.UseDelayedAction Then
											' In delayed mode, any pending trigger is cancelled
											' and a new one starts. If the button is released
											' before MIDI_SAFETY_DELAY, the release path cancels
											' the token and the press action never runs.
											actions.CancelDelayTrigger()
											actions.DelayTriggerCts = New CancellationTokenSource()
											Dim token = actions.DelayTriggerCts.Token
											Task.Run(Async Function()
														 Try
															 Await Task.Delay(MIDI_SAFETY_DELAY, token)
														 Catch ex As TaskCanceledException
															 Return
														 Catch ex As Exception
															 Return
														 End Try
														 If Not token.IsCancellationRequested Then
															 Append($"XKeys: Delayed PressActionAssignment '{actions.PressActionAssignment.ToString()}'", DebugMode.Hardware, DebugIndent.None)
															 Try
																 TriggerItemEvent(actions.PressActionAssignment, isNoteOn, $"Midi({button.NoteNumber})")
															 Catch ex As Exception
																 ReportError("delay triggering the PressActionAssignment event", ex, True)
															 End Try
														 End If
													 End Function, token)
										Else
											Append($"XKeys: PressActionAssignment '{actions.PressActionAssignment.ToString()}'", DebugMode.Hardware, DebugIndent.None)
											Try
												TriggerItemEvent(actions.PressActionAssignment, isNoteOn, $"Midi({button.NoteNumber})")
											Catch ex As Exception
												ReportError("triggering the PressActionAssignment event", ex, True)
											End Try
										End If
									End If
									actions.ReleaseActionIsActive = False
								Else
									' Cancels any pending delayed press before the release action
									' is considered.
									actions.CancelDelayTrigger()
									actions.PressActionIsActive = False
									If actions.ReleaseActionAssignment IsNot Nothing AndAlso Not actions.ReleaseActionIsActive Then
										actions.ReleaseActionIsActive = True
										Append($"XKeys: ReleaseActionAssignment '{actions.ReleaseActionAssignment.ToString()}'", DebugMode.Hardware, DebugIndent.None)
										Try
											TriggerItemEvent(actions.ReleaseActionAssignment, isNoteOn, $"Midi({button.NoteNumber})")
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
			Finally
				If gotLock Then
					_ProcessingMessageSemaphore.Release()
				End If
			End Try
		End If
	End Sub

	Public Overrides Async Function StartupAsync(device As MidiManager.SupportedMidiDevice, silentMode As Boolean) As Task(Of Boolean)

		' Forwards to the base overload with Nothing for the two extra arguments.
		Return Await StartupAsync(device, silentMode, Nothing, Nothing)
	End Function

	Public Overrides Async Function ShutdownAsync() As Task
		' _ShuttingDown stays True for the whole teardown and is cleared at the end.
		_ShuttingDown = True

		' Input is stopped first, so no button or fader events arrive while the surface is being
		' reset.
		If _MidiIn IsNot Nothing Then
			Try
				_MidiIn.Stop()
				_MidiIn.Dispose()
				_MidiIn = Nothing
			Catch ex As Exception
			Finally
				_MidiIn = Nothing
			End Try
		End If
		If _MidiOut IsNot Nothing Then
			' Each line goes through the LedStates check, so only LEDs not already off receive a
			' message.
			For Each line In StatusDisplayLines
				SetStatusDisplayLine(line, HardwareLineStateEnum.Off, TimeSpan.Zero)
			Next
			Await Task.Delay(125).ConfigureAwait(False)

			For ch = 1 To 8
				' Each fader is zeroed and its strip blanked in turn, with a pause after each
				' fader move. The output is closed only after all eight strips are done.
				Await MoveFaderAsync(ch, 0).ConfigureAwait(False)
				Await Task.Delay(MIDI_SAFETY_DELAY).ConfigureAwait(False)
				Await SetLcdDisplayASync(ch, 1, "").ConfigureAwait(False)
				Await SetLcdDisplayASync(ch, 2, "").ConfigureAwait(False)
			Next ch
			Try
				_MidiOut.Close()
				_MidiOut.Dispose()
				_MidiOut = Nothing
			Catch ex As Exception
				' Do nothing
			Finally
				_MidiOut = Nothing
			End Try
		End If

		_ShuttingDown = False
	End Function

End Class
End Namespace
