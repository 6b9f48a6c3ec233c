' Links the playout mixer layer to a DHD console over Ember+ (S101 framing on a TCP socket).
' Configured console channel identifiers are mapped to mic slots first and then player slots, and
' the code reads and writes on/off, PFL and fader values on those channels. Setting
' ConnectionSettings fixes the slot layout. StartConnectionAsync then opens the socket, builds the
' Ember consumer tree, and binds each identifier to its ChannelStates slot with seeded fader
' flags. StopConnection tears all of this down and marks the slots offline. A lost connection or a
' failed connect starts a one-shot 5-second timer that calls StartConnectionAsync again while no
' client exists, and one semaphore lets only one connect attempt run at a time.
Imports System.Timers
Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI
Imports GaldeLio.HardCoreClient6
Imports GaldeLio.Localisation
Imports GaldeLio.MyriadPlayout6.My.Resources
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Hardware
Imports GaldeLio.MyriadPlayoutCore6.MixerInterface.ChannelState.LedColorEnum
Imports GaldeLio.MyriadPlayoutCore6.UI
Imports Lawo.EmberPlusSharp.Model
Imports Lawo.EmberPlusSharp.S101
Imports Lawo.IO
Imports Newtonsoft.Json
Imports System.Net.Sockets
Imports System.Threading

Namespace Mixers.DHD

	Public Class DHDMixer
		Inherits MixerInterface

#Region "Public interface properties"

		Public Sub New(mediaEngine As MediaEngine, hardwareManager As HardwareManager)
			MyBase.New(mediaEngine, hardwareManager)
		End Sub

		''' <summary>
		''' These defaults (four mic slots 0-3, then four player slots 4-7) apply only until
		''' ConnectionSettings is assigned, which recomputes all five counts from the identifier
		''' lists.
		''' </summary>
		Public Overrides ReadOnly Property NumberChannels As Short = 8
		Public Overrides ReadOnly Property FirstMicChannel As Short = 0
		Public Overrides ReadOnly Property NumberMicChannels As Short = 4
		Public Overrides ReadOnly Property FirstMyriadChannel As Short = 4
		Public Overrides ReadOnly Property NumberMyriadChannels As Short = 4
		Public Overrides ReadOnly Property MixerType As String = "DHD"
		''' <summary>
		''' Holds the deserialized settings; the ConnectionSettings getter re-serialises this
		''' object, and the binding loops in StartConnectionAsync read its identifier lists
		''' directly.
		''' </summary>
		Private _ConnectionSettings As New DHDConnectionSettings
		''' <summary>
		''' A flat list of mic identifiers followed by player identifiers, so an index here equals a
		''' mixer channel number; the media action handler uses it to find the console channel of a
		''' player.
		''' </summary>
		Private ReadOnly _ChannelIdentifiers As New List(Of MixerChannelIdentifier)

		Public Overrides Property ConnectionSettings As String
			Get
				Return JsonConvert.SerializeObject(_ConnectionSettings)
			End Get
			Set(value As String)
				' Any deserialization or counting failure is swallowed, which leaves the previous
				' settings, counts and identifier list unchanged.
				Try

					Dim settings = JsonConvert.DeserializeObject(Of DHDConnectionSettings)(value)

					' JSON text "null" deserializes to Nothing, so it is replaced by default
					' settings rather than leaving the field empty.
					If settings Is Nothing Then settings = New DHDConnectionSettings

					_ConnectionSettings = settings

					' Mic slots always start at 0 and player slots follow directly. For example, 2
					' mic identifiers and 3 player identifiers give 5 channels, mics at 0-1,
					' players starting at 2, and 3 player channels.
					_NumberChannels = CShort(_ConnectionSettings.MicChannelIdentifiers.Count + _ConnectionSettings.MyriadChannelIdentifiers.Count)
					_FirstMicChannel = 0
					_NumberMicChannels = CShort(_ConnectionSettings.MicChannelIdentifiers.Count)
					_FirstMyriadChannel = FirstMicChannel + NumberMicChannels
					_NumberMyriadChannels = CShort(_ConnectionSettings.MyriadChannelIdentifiers.Count)

					' Rebuilt in the same mic-then-player order as the counts above, so the
					' indexes stay aligned with the channel numbers.
					_ChannelIdentifiers.Clear()
					_ChannelIdentifiers.AddRange(_ConnectionSettings.MicChannelIdentifiers)
					_ChannelIdentifiers.AddRange(_ConnectionSettings.MyriadChannelIdentifiers)
					NotifyPropertyChanged(Nothing)

				Catch ex As Exception

				End Try
			End Set
		End Property

		''' <summary>
		''' Bound console channels indexed by 0-based slot, filled by StartConnectionAsync with
		''' Nothing entries for identifiers that could not be resolved. StopConnection empties both
		''' lists, so the 1-based range checks reject every number while disconnected.
		''' </summary>
		Private ReadOnly _MicChannels As New List(Of Channel)
		Private ReadOnly _MyriadChannels As New List(Of Channel)

		''' <summary>
		''' playerNumber is 1-based, so player 3 reads _MyriadChannels(2). A Nothing placeholder
		''' raises inside the Try and is returned as a failed result.
		''' </summary>
		Public Overrides Function ReadMyriadChannelFaderPosition(playerNumber As Integer) As DoubleResult
			If Not IsInRange(playerNumber, 1, _MyriadChannels.Count) Then Return New DoubleResult With {.FailMessage = PlayoutStringResources.InvalidPlayerNumberText}
			Try
				Return New DoubleResult(CDbl(_MyriadChannels(playerNumber - 1).Fader.Value))
			Catch ex As Exception
				Return New DoubleResult(___BRDebug.ReportError(DatabaseResources.ReadingMyriadChannelFaderPositionText, ex), ex)
			End Try
		End Function

		Public Overrides Function ReadMicChannelFaderPosition(micNumber As Integer) As DoubleResult
			If Not IsInRange(micNumber, 1, _MicChannels.Count) Then Return New DoubleResult With {.FailMessage = PlayoutStringResources.InvalidPlayerNumberText}
			Try
				Return New DoubleResult(CDbl(_MicChannels(micNumber - 1).Fader.Value))
			Catch ex As Exception
				Return New DoubleResult(___BRDebug.ReportError(GeneralResources.ReadingMicChannelFaderPositionText, ex), ex)
			End Try
		End Function

		''' <summary>
		''' Console-channel methods search the live device tree by raw identifier, so they also
		''' reach channels not bound to any slot, and they report ChannelNotFound while
		''' disconnected.
		''' </summary>
		Public Overrides Function ReadConsoleChannelOnOff(channelIdentifier As String) As BooleanResult
			Dim channel = FindDHDDeviceChannelByIdentifier(channelIdentifier)
			If channel Is Nothing Then Return New BooleanResult With {.FailMessage = GeneralResources.ChannelNotFoundText}
			Return New BooleanResult(CBool(channel.Channel_ON.Value))
		End Function

		Public Overrides Function WriteConsoleChannelOnOff(channelIdentifier As String, newState As Boolean) As BooleanResult
			Dim channel = FindDHDDeviceChannelByIdentifier(channelIdentifier)
			If channel Is Nothing Then Return New BooleanResult With {.FailMessage = GeneralResources.ChannelNotFoundText}
			Try
				___BRDebug.Append($"DHDMixer:WriteConsoleChannelOnOff: setting DHD.({channelIdentifier}).Channel_ON={newState}", DebugMode.dbgNone)

				channel.Channel_ON.Value = newState
				Return BooleanResult.TrueResult
			Catch ex As Exception
				Return New BooleanResult(___BRDebug.ReportError(GeneralResources.TurningChannelOnOffText, ex), ex)
			End Try
		End Function

		Public Overrides Function ReadConsoleChannelPFL(channelIdentifier As String) As BooleanResult
			Dim channel = FindDHDDeviceChannelByIdentifier(channelIdentifier)
			If channel Is Nothing Then Return New BooleanResult With {.FailMessage = GeneralResources.ChannelNotFoundText}
			Return New BooleanResult(CBool(channel.PFL.Value))
		End Function

		Public Overrides Function ReadConsoleChannelFaderPosition(channelIdentifier As String) As DoubleResult
			Dim channel = FindDHDDeviceChannelByIdentifier(channelIdentifier)
			If channel Is Nothing Then Return New DoubleResult With {.FailMessage = GeneralResources.ChannelNotFoundText}
			Return New DoubleResult(CDbl(channel.Fader.Value))
		End Function

		Public Overrides Function WriteConsoleChannelFaderPosition(channelIdentifier As String, newPosition As Double) As BooleanResult
			Dim channel = FindDHDDeviceChannelByIdentifier(channelIdentifier)
			If channel Is Nothing Then Return New BooleanResult With {.FailMessage = GeneralResources.ChannelNotFoundText}
			Try
				' CLng rounds the double to the nearest whole number, with halves going to the
				' even neighbour, so 12.5 is written as 12 and 13.5 as 14.
				channel.Fader.Value = CLng(newPosition)
				Return BooleanResult.TrueResult
			Catch ex As Exception
				Return New BooleanResult(___BRDebug.ReportError("setting the channel fader position", ex), ex)
			End Try
		End Function

#End Region


		''' <summary>
		''' A player's 1-based Reference maps to a mixer channel as FirstMyriadChannel + Reference -
		''' 1; with four mic slots, player 2 maps to channel 5. References outside
		''' 0..NumberChannels-1 are ignored.
		''' </summary>
		Private Overloads Sub _MediaEngine_ActionEvent(sender As MediaEngine, player As MediaPlayerBase, e As MediaPlayerState.PlayerEventArgs) Handles _MediaEngine.ActionEvent
			With player
				Dim masterChannelNumber = FirstMyriadChannel + .Reference - 1
				If Not IsInRange(masterChannelNumber, 0, NumberChannels - 1) Then Exit Sub
				'NB! DO NOT CHANGE THE FADER STATE HERE, THIS IS HANDLED FULLY BY THE ChannelState CLASS
				'CONFIGURE THE CHANNEL LED HERE AS IT DOES NOT REFLECT THE FADER STATE
				Select Case e.Action
					' An explicit stop action switches the console channel off, the same as the
					' Paused and Stopped states below.
					Case MediaPlayerState.PlayerEventArgs.ActionEnum.ActionStop
						Dim channel = FindDHDDeviceChannelByIdentifier(_ChannelIdentifiers(masterChannelNumber)?.Identifier)
						If channel IsNot Nothing Then
							___BRDebug.Append($"DHDMixer:MediaAction.{e.Action}: setting DHD.({_ChannelIdentifiers(masterChannelNumber)?.Identifier}).Channel_ON=FALSE", DebugMode.dbgNone)
							channel.Channel_ON.Value = False
						End If
					Case MediaPlayerState.PlayerEventArgs.ActionEnum.Paused, MediaPlayerState.PlayerEventArgs.ActionEnum.Stopped 'Main MediaActions
						Dim channel = FindDHDDeviceChannelByIdentifier(_ChannelIdentifiers(masterChannelNumber)?.Identifier)
						If channel IsNot Nothing Then
							___BRDebug.Append($"DHDMixer:MediaAction.{e.Action}: setting DHD.({_ChannelIdentifiers(masterChannelNumber)?.Identifier}).Channel_ON=FALSE", DebugMode.dbgNone)
							channel.Channel_ON.Value = False
						End If
					Case MediaPlayerState.PlayerEventArgs.ActionEnum.Playing 'Can start 
						Dim channel = FindDHDDeviceChannelByIdentifier(_ChannelIdentifiers(masterChannelNumber)?.Identifier)
						If channel IsNot Nothing Then
							___BRDebug.Append($"DHDMixer:MediaAction.Playing: setting DHD.({_ChannelIdentifiers(masterChannelNumber)?.Identifier}).Channel_ON=TRUE", DebugMode.dbgNone)
							channel.Channel_ON.Value = True
						End If
					' Actions flagged as pause leave the console channel untouched.
					Case MediaPlayerState.PlayerEventArgs.ActionEnum.ActionPause 'MediaActions with pause flag set
				End Select
			End With
		End Sub

#Region "Connection handling"


		''' <summary>
		''' Declared WithEvents so the ConnectionLost handler below is attached. Nothing means
		''' disconnected, which the reconnect timer checks.
		''' </summary>
		Private WithEvents _EmberClient As S101Client

		''' <summary>
		''' Teardown comes first so the lists and slots are offline before the timer schedules the
		''' next attempt.
		''' </summary>
		Private Sub _EmberClient_ConnectionLost(sender As Object, e As ConnectionLostEventArgs) Handles _EmberClient.ConnectionLost
			StopConnection()
			_AutoReconnectTimer.Start()
		End Sub

		Private _DHDDeviceConsumerRoot As Consumer(Of DHDDeviceRoot)

		''' <summary>
		''' AutoReset False makes each Start produce a single tick 5 seconds later. Retries repeat
		''' only because every failure path calls Start again.
		''' </summary>
		Private WithEvents _AutoReconnectTimer As New System.Timers.Timer() With {.AutoReset = False,
																				   .Interval = 5000,
																				   .Enabled = False}

		''' <summary>
		''' The retry is skipped if a client already exists. Otherwise StartConnectionAsync runs
		''' through DispatchService with isReconnecting True, so no progress window is shown.
		''' </summary>
		Private Async Sub _AutoReconnectTimer_Elapsed(sender As Object, e As ElapsedEventArgs) Handles _AutoReconnectTimer.Elapsed
			If _EmberClient Is Nothing Then
				Await DispatchService.InvokeAsyncFn(Async Sub()
														Await StartConnectionAsync(True)
													End Sub)
			End If
		End Sub

		''' <summary>
		''' The null-conditional chain yields Nothing when there is no consumer yet or the device
		''' tree is not populated, and the first channel with a matching identifier wins.
		''' </summary>
		Private Function FindDHDDeviceChannelByIdentifier(channelId As String) As Channel
			Return _DHDDeviceConsumerRoot?.Root?.Device?.Channels?.Children?.FirstOrDefault(Function(c) c.Identifier = channelId)
		End Function

		''' <summary>
		''' Stopping the timer first keeps a pending retry from firing during teardown. The consumer
		''' is disposed before the S101 client it was created from.
		''' </summary>
		Private Sub StopConnection()

			_AutoReconnectTimer.Stop()

			If _DHDDeviceConsumerRoot IsNot Nothing Then
				_DHDDeviceConsumerRoot.Dispose()
				_DHDDeviceConsumerRoot = Nothing
			End If

			If _EmberClient IsNot Nothing Then
				_EmberClient.Dispose()
				_EmberClient = Nothing
			End If

			_MicChannels.Clear()
			_MyriadChannels.Clear()

			' Mark all channels offline
			For index = 0 To NumberChannels - 1
				With ChannelStates(index)
					ProcessFaderStateChangeNotification(index, 0)
					.LedColor = BlackLED
					.FaderStateRecieved = False
				End With
			Next

			MicLiveActive = False

		End Sub

		Protected Overrides ReadOnly Property UseChannelButtonsAsTrigger As Boolean = True
		Protected Overrides ReadOnly Property AlwaysUseFaderStateAsTrigger As Boolean = False
		Protected Overrides ReadOnly Property SupportsBehaviourForceUseFaderState As Boolean = False
		Protected Overrides ReadOnly Property FaderOpenIsOnOff As Boolean = False

		Protected Overrides Sub SendLEDColor(index As Integer, value As MixerInterface.ChannelState.LedColorEnum)

		End Sub

		Protected Overrides Sub SetStatusDisplayLine(line As OtherDeviceBase.StatusDisplayLine, newState As HardwareLineStateEnum, pulseDuration As TimeSpan)

		End Sub

		''' <summary>
		''' Runs one connect attempt at a time under _Connecting, which the Finally always releases.
		''' Success means the consumer tree exists and all configured identifiers have been bound to
		''' slots.
		''' </summary>
		Public Overrides Async Function StartConnectionAsync(isReconnecting As Boolean) As Task(Of BooleanResult)

			___BRDebug.EnterMethod2(DebugMode.dbgHardware, "")

			Await _Connecting.WaitAsync

			Try

				Dim dhdSettings As DHDConnectionSettings = Nothing
				Try
					' Settings are re-read through the ConnectionSettings getter, a JSON
					' round-trip of _ConnectionSettings, to get the host and port.
					dhdSettings = JsonConvert.DeserializeObject(Of DHDConnectionSettings)(ConnectionSettings)
				Catch ex As Exception
					Return New BooleanResult(___BRDebug.ReportError("getting the connection settings for the DHD console", ex), ex)
				End Try
				If dhdSettings Is Nothing Then
					___BRDebug.ExitMethod2(DebugMode.dbgHardware, "No settings found")
					Return New BooleanResult With {.FailMessage = DatabaseResources.NoConnectionSettingsFoundText}
				End If

				Dim connectionWindow As ProgressBarWindow = Nothing
				' Connection attempts repeat for up to 30 seconds, with a 1-second pause after
				' each failed attempt. The progress value is elapsed time as a percentage of the
				' timeout, so 12 seconds gives 40.
				Dim connectionTimeout = TimeSpan.FromSeconds(30.0)
				Dim connectStopwatch As Stopwatch = Stopwatch.StartNew()

				Dim tcpClient As New TcpClient
				Do Until tcpClient.Connected Or connectStopwatch.Elapsed >= connectionTimeout

					Try
						Await tcpClient.ConnectAsync(dhdSettings.Host, dhdSettings.Port)
						If tcpClient.Connected Then
							Dim tcpClientStream = tcpClient.GetStream
							' The S101 client reads and writes through the socket's stream
							' delegates. Consumer.CreateAsync then builds the DHDDeviceRoot tree
							' that FindDHDDeviceChannelByIdentifier walks.
							_EmberClient = New S101Client(tcpClient, New ReadAsyncCallback(AddressOf tcpClientStream.ReadAsync), New WriteAsyncCallback(AddressOf tcpClientStream.WriteAsync))
							_DHDDeviceConsumerRoot = Await Consumer(Of DHDDeviceRoot).CreateAsync(_EmberClient)
							Exit Do
						End If
					Catch ex As Exception
						' We will just handle the timer approach
						If tcpClient.Connected Then
							StopConnection()
							tcpClient.Dispose()
							connectionWindow?.Close()
							Throw
						End If
					End Try

					' Only first connects (not reconnects) show a window. It is created after the
					' first failed attempt, and later attempts update its caption.
					If Not isReconnecting Then
						If connectionWindow Is Nothing Then
							connectionWindow = New ProgressBarWindow(New ProgressClass(String.Format(PlayoutStringResources.ConnectingToDhdConsole0Text, dhdSettings.Host))) With {.Width = 500}
							connectionWindow.Show()
						Else
							connectionWindow.Progress.CurrentActionCaption = String.Format(PlayoutStringResources.TryingToConnectToDhdConsole0Text, dhdSettings.Host)
						End If
					End If

					Await Task.Delay(1000)
					If connectionWindow IsNot Nothing Then connectionWindow.Progress.CurrentActionProgress = 100 * (connectStopwatch.ElapsedMilliseconds / connectionTimeout.TotalMilliseconds)

				Loop

				If connectionWindow IsNot Nothing Then
					connectionWindow.Close()
					connectionWindow = Nothing
				End If

				' A missing client after the loop means it ended on the timeout. Throwing routes
				' this through the outer Catch, so a retry is scheduled.
				If _EmberClient Is Nothing Then
					tcpClient.Dispose()
					Throw New TimeoutException(PlayoutStringResources.ConnectionAttemptToDhdConsoleTimedOutText)
				End If

				' Cleared here and set again below only if some bound mic is found live.
				MicLiveActive = False

				For micChannel = 0 To _ConnectionSettings.MicChannelIdentifiers.Count - 1
					With _ConnectionSettings.MicChannelIdentifiers(micChannel)
						' A blank or unknown identifier is skipped, and its list entry stays
						' empty, so later mics keep their configured slot and list position.
						If Not String.IsNullOrWhiteSpace(?.Identifier) Then
							Dim dhdChannel = FindDHDDeviceChannelByIdentifier(.Identifier)
							If dhdChannel IsNot Nothing Then
								_MicChannels.Add(dhdChannel)

								dhdChannel.IsMicChannel = True
								dhdChannel.MixerInterface = Me
								dhdChannel.MixerChannelNumber = FirstMicChannel + micChannel
								dhdChannel.MixerChannelState = ChannelStates(dhdChannel.MixerChannelNumber)

								' A mic counts as live only when its fader is above Minimum (or
								' above -16000 if Minimum is Nothing) and Channel_ON is true; it
								' then gets MicOn plus Fader_Open, otherwise no flags.
								If dhdChannel.Fader.Value > If(dhdChannel.Fader.Minimum, -16000) AndAlso dhdChannel.Channel_ON.Value = True Then
									ProcessFaderStateChangeNotification(FirstMicChannel + micChannel, MixerInterface.ChannelState.FaderStateFlags.MicOn Or MixerInterface.ChannelState.FaderStateFlags.Fader_Open)
									MicLiveActive = True
								Else
									ProcessFaderStateChangeNotification(FirstMicChannel + micChannel, 0)
								End If

								ChannelStates(FirstMicChannel + micChannel).IsPreFadeActive = dhdChannel.PFL.Value

							End If
						End If
					End With
					' If nothing was added this pass, the count still equals the loop index, so a
					' Nothing placeholder keeps the slot positions. For example, with three mics
					' and an unknown second identifier, the list becomes channel, Nothing,
					' channel.
					If _MicChannels.Count = micChannel Then _MicChannels.Add(Nothing)
				Next

				For myriadChannel = 0 To _ConnectionSettings.MyriadChannelIdentifiers.Count - 1
					With _ConnectionSettings.MyriadChannelIdentifiers(myriadChannel)
						If Not String.IsNullOrWhiteSpace(?.Identifier) Then
							Dim dhdChannel = FindDHDDeviceChannelByIdentifier(.Identifier)
							If dhdChannel IsNot Nothing Then
								_MyriadChannels.Add(dhdChannel)
								dhdChannel.MixerInterface = Me
								dhdChannel.MixerChannelNumber = FirstMyriadChannel + myriadChannel
								dhdChannel.MixerChannelState = ChannelStates(dhdChannel.MixerChannelNumber)

								' The player flags are set independently: Channel_ON gives
								' MachineOn, and a fader above minimum gives Fader_Open. A channel
								' that is on with its fader down gets MachineOn only.
								Dim fsf As MixerInterface.ChannelState.FaderStateFlags = 0

								If dhdChannel.Channel_ON.Value = True Then
									fsf = fsf Or MixerInterface.ChannelState.FaderStateFlags.MachineOn
								End If

								If dhdChannel.Fader.Value > If(dhdChannel.Fader.Minimum, -16000) Then
									fsf = fsf Or MixerInterface.ChannelState.FaderStateFlags.Fader_Open
								End If

								ProcessFaderStateChangeNotification(FirstMyriadChannel + myriadChannel, fsf)
								ChannelStates(FirstMyriadChannel + myriadChannel).IsPreFadeActive = dhdChannel.PFL.Value
							End If
						End If
					End With
					' The same placeholder rule as the mic loop keeps player N at index N-1.
					If _MyriadChannels.Count = myriadChannel Then _MyriadChannels.Add(Nothing)
				Next

				___BRDebug.ExitMethod("Success")
				Return New BooleanResult(True)

			Catch ex As Exception

				' Every failure that reaches here, including the timeout, schedules another
				' attempt in 5 seconds.
				_AutoReconnectTimer.Start()
				Return New BooleanResult(___BRDebug.ReportError("connecting to the DHD console", ex), ex)

			Finally

				_Connecting.Release()

			End Try

		End Function

		''' <summary>
		''' Teardown is synchronous and does not take _Connecting; the awaited completed task only
		''' gives the method its async shape.
		''' </summary>
		Public Overrides Async Function StopConnectionAsync() As Task

			___BRDebug.EnterMethod()

			Await Task.CompletedTask

			StopConnection()

			___BRDebug.ExitMethod("Success")

		End Function

		''' <summary>
		''' An initial count of 1 lets one StartConnectionAsync run at a time, and others wait at
		''' WaitAsync.
		''' </summary>
		Private ReadOnly _Connecting As New SemaphoreSlim(1)

	#End Region


		''' <summary>
		''' playerNumber is 1-based against the bound list. Writing to a Nothing placeholder throws
		''' inside the Try and is returned as a failure.
		''' </summary>
		Public Overrides Async Function WriteMyriadChannelOnOffAsync(playerNumber As Integer, newState As Boolean) As Task(Of BooleanResult)
			If Not IsInRange(playerNumber, 1, _MyriadChannels.Count) Then
				Await Task.CompletedTask
				Return New BooleanResult(False) With {.FailMessage = PlayoutStringResources.InvalidPlayerNumberText}
			End If
			Try
				___BRDebug.Append($"DHDMixer:WriteMyriadChannelOnOff: setting DHD.({_MyriadChannels(playerNumber - 1)?.Identifier}).Channel_ON={newState}", DebugMode.dbgNone)
				_MyriadChannels(playerNumber - 1).Channel_ON.Value = newState
				Return BooleanResult.TrueResult
			Catch ex As Exception
				Return New BooleanResult(___BRDebug.ReportError("turning the channel on/off", ex), ex)
			End Try
		End Function

		''' <summary>
		''' Sets PFL on the player's bound console channel, using the same 1-based indexing and
		''' placeholder behaviour as the on/off write.
		''' </summary>
		Public Overrides Async Function WriteMyriadChannelPFLAsync(playerNumber As Integer, newState As Boolean) As Task(Of BooleanResult)
			Await Task.CompletedTask
			If Not IsInRange(playerNumber, 1, _MyriadChannels.Count) Then Return New BooleanResult(False) With {.FailMessage = PlayoutStringResources.InvalidPlayerNumberText}
			Try
				_MyriadChannels(playerNumber - 1).PFL.Value = newState
				Return BooleanResult.TrueResult
			Catch ex As Exception
				Return New BooleanResult(___BRDebug.ReportError(GeneralResources.TurningChannelPflOnOffText, ex), ex)
			End Try
		End Function

		''' <summary>
		''' The position is rounded by CLng before it is written, as in
		''' WriteConsoleChannelFaderPosition.
		''' </summary>
		Public Overrides Async Function WriteMyriadChannelFaderPositionAsync(playerNumber As Integer, newPosition As Double) As Task(Of BooleanResult)
			If Not IsInRange(playerNumber, 1, _MyriadChannels.Count) Then Return New BooleanResult(False) With {.FailMessage = PlayoutStringResources.InvalidPlayerNumberText}
			Try
				_MyriadChannels(playerNumber - 1).Fader.Value = CLng(newPosition)
				Await Task.CompletedTask
				Return BooleanResult.TrueResult
			Catch ex As Exception
				Return New BooleanResult(___BRDebug.ReportError(DatabaseResources.SettingMyriadChannelFaderPositionText, ex), ex)
			End Try
		End Function

		''' <summary>
		''' Mic numbers are 1-based against _MicChannels, so mic 1 is the first configured mic
		''' identifier.
		''' </summary>
		Public Overrides Async Function WriteMicChannelOnOffAsync(micNumber As Integer, newState As Boolean) As Task(Of BooleanResult)
			Await Task.CompletedTask
			If Not IsInRange(micNumber, 1, _MicChannels.Count) Then Return New BooleanResult(False) With {.FailMessage = PlayoutStringResources.InvalidPlayerNumberText}
			Try
				___BRDebug.Append($"DHDMixer:WriteMicChannelOnOff: setting DHD.({_MicChannels(micNumber - 1)?.Identifier}).Channel_ON={newState}", DebugMode.dbgNone)
				_MicChannels(micNumber - 1).Channel_ON.Value = newState
				Return BooleanResult.TrueResult
			Catch ex As Exception
				Return New BooleanResult(___BRDebug.ReportError("turning the channel on/off", ex), ex)
			End Try
		End Function

		Public Overrides Async Function WriteMicChannelPFLAsync(micNumber As Integer, newState As Boolean) As Task(Of BooleanResult)
			Await Task.CompletedTask
			If Not IsInRange(micNumber, 1, _MicChannels.Count) Then Return New BooleanResult(False) With {.FailMessage = PlayoutStringResources.InvalidPlayerNumberText}
			Try
				_MicChannels(micNumber - 1).PFL.Value = newState
				Return BooleanResult.TrueResult
			Catch ex As Exception
				Return New BooleanResult(___BRDebug.ReportError(GeneralResources.TurningChannelPflOnOffText, ex), ex)
			End Try
		End Function

		''' <summary>
		''' The fader value is rounded by CLng, so fractional positions are never sent to the
		''' console.
		''' </summary>
		Public Overrides Async Function WriteMicChannelFaderPositionAsync(micNumber As Integer, newPosition As Double) As Task(Of BooleanResult)
			If Not IsInRange(micNumber, 1, _MicChannels.Count) Then Return New BooleanResult(False) With {.FailMessage = PlayoutStringResources.InvalidPlayerNumberText}
			Try
				_MicChannels(micNumber - 1).Fader.Value = CLng(newPosition)
				Await Task.CompletedTask
				Return BooleanResult.TrueResult
			Catch ex As Exception
				Return New BooleanResult(___BRDebug.ReportError(GeneralResources.SettingMicChannelFaderPositionText, ex), ex)
			End Try
		End Function

		''' <summary>
		''' Looks the channel up by raw identifier, like the other console-channel methods, and
		''' needs no slot binding.
		''' </summary>
		Public Overrides Async Function WriteConsoleChannelPFLAsync(channelIdentifier As String, newState As Boolean) As Task(Of BooleanResult)
			Await Task.CompletedTask
			Dim channel = FindDHDDeviceChannelByIdentifier(channelIdentifier)
			If channel Is Nothing Then Return New BooleanResult With {.FailMessage = GeneralResources.ChannelNotFoundText}
			Try
				channel.PFL.Value = newState
				Return BooleanResult.TrueResult
			Catch ex As Exception
				Return New BooleanResult(___BRDebug.ReportError("turning the channel PFL on/off", ex), ex)
			End Try
		End Function

	End Class

End Namespace
