' Couples one MIDI controller channel to a media player's volume in both directions. Incoming
' fader messages from the parent device are scaled to a 0–100 volume and written to the player.
' Player play and stop actions and volume changes are sent back through the parent device to move
' a motorised fader or update an LCD line. Non-motorised faders use a pickup rule: they only drive
' the volume once they have come near it.
Imports GaldeLio.Common6.Logging
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6.PlayoutSettingsCore.ConnectionSettings
Imports GaldeLio.MyriadMediaEngineCore6.MediaPlayerState.PlayerEventArgs
Imports NAudio.Midi

Namespace Midi
	Public Class MidiDeviceChannel
		Private ReadOnly _ParentDevice As MidiDeviceBase
		Private ReadOnly _Channel As Integer
		Private ReadOnly _HasMotorisedFader As Boolean
		Private ReadOnly _HasLCD As Boolean
		''' <summary>
		''' For faders without a motor, True only once the physical fader has come within 5 of the
		''' player volume.
		''' </summary>
		Private _IsSyncedWithPlayerFader As Boolean
		Public LastSentFaderPosition As Single

		Public Sub New(parentDevice As MidiDeviceBase,
					   channel As Integer,
					   mediaPlayer As MediaPlayerBase,
					   deviceType As MidiControllerDeviceTypeEnum)
			_ParentDevice = parentDevice
			_Channel = channel
			_Player = mediaPlayer

			' Any device type not listed leaves all three flags False.
			Select Case deviceType
				Case MidiControllerDeviceTypeEnum.Novation_Headphone
					_IsSyncedWithPlayerFader = False
				Case MidiControllerDeviceTypeEnum.FaderFox_EC4
					_HasMotorisedFader = True
					_HasLCD = True
					_IsSyncedWithPlayerFader = True
			End Select

		End Sub

		WithEvents _Player As MediaPlayerBase

		Private _LastFaderVolume As Single
		Public Sub FaderPositionChanged(e As MidiEvent)
			If e Is Nothing Then Exit Sub
			If _Player Is Nothing Then Exit Sub

			If TypeOf e Is PitchWheelChangeEvent Then
				With CType(e, PitchWheelChangeEvent)
					' Pitch-wheel range 0–16383 maps to 0–100, so 8192 gives 50.
					_LastFaderVolume = CSng(100 * (.Pitch / 16384))
					' A change of less than 1 leaves the player volume untouched.
					If Not IsNumberNear(_Player.CurrentVolume, _LastFaderVolume, 1.0F) Then
						_Player.CurrentVolume = _LastFaderVolume
					End If
				End With
			ElseIf TypeOf e Is ControlChangeEvent Then

				With CType(e, ControlChangeEvent)
					' Controller range 0–127 maps to 0–100, so 127 gives 100 and 64 gives about
					' 50.4.
					_LastFaderVolume = CSng(100 * (.ControllerValue / 127))

					If Not _HasMotorisedFader Then

						If Not _IsSyncedWithPlayerFader Then
							If IsNumberNear(_LastFaderVolume, _Player.CurrentVolume, 5.0F) Then
								_IsSyncedWithPlayerFader = True
							End If
						End If

					End If

					If _HasMotorisedFader OrElse _IsSyncedWithPlayerFader Then
						If Not IsNumberNear(_Player.CurrentVolume, _LastFaderVolume, 1.0F) Then
							_Player.CurrentVolume = _LastFaderVolume
						End If
					End If

				End With
			End If

		End Sub

		Private Async Sub _Player_ActionEvent(sender As MediaPlayerBase, e As MediaPlayerState.PlayerEventArgs) Handles _Player.ActionEvent
			Select Case e.Action
				Case ActionEnum.Play
					If _HasMotorisedFader Then
						' On play the motorised fader is sent to the top of the pitch-wheel range.
						' On pause or stop it is sent to 0.
						Dim pitchV As New PitchWheelChangeEvent(0, _Channel, 16383)
						Await _ParentDevice.SendMidiMessageAsync(pitchV)
					End If

					If _HasLCD Then
						Await _ParentDevice.SetLcdDisplayASync(_Channel, 2, If(sender?.State?.MediaItem?.Title, ""))
					End If

				Case ActionEnum.Pause, ActionEnum.Stop, ActionEnum.StopAndFadeOut
					If _HasMotorisedFader Then
						Dim pitchV As New PitchWheelChangeEvent(0, _Channel, 0)
						Await _ParentDevice.SendMidiMessageAsync(pitchV)
					End If

					If _HasLCD Then
						Await _ParentDevice.SetLcdDisplayASync(_Channel, 2, "")
					End If

			End Select
		End Sub

		Private Async Sub _Player_CurrentVolumeChangedEvent(sender As MediaPlayerBase, newVolume As Single) Handles _Player.CurrentVolumeChangedEvent
			If _HasMotorisedFader Then
				Await _ParentDevice.MoveFaderAsync(_Channel, newVolume)
				' Stores the pushed value so the next incoming fader message is compared against
				' where the fader was sent.
				_LastFaderVolume = newVolume
			Else
				' If the volume changed elsewhere by more than 5 from the fader's last value, the
				' fader must catch up again before it can control the volume.
				_IsSyncedWithPlayerFader = IsNumberNear(_LastFaderVolume, newVolume, 5.0F)
			End If
		End Sub
	End Class

End Namespace
