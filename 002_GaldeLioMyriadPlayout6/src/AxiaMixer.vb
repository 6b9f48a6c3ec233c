' Drives an Axia console over a TCP text link, turning media player actions into GPI commands and
' the console's GPO reports back into fader and preview changes. StartConnectionAsync creates the
' connection, and once it reports Connected a login preamble is sent and GPI channels 1 to 8 get a
' starting pattern. Player events arrive through the PreviewActionEvent handler, which maps a
' player reference straight to a channel index and sends two GPI lines per change through
' SendToMixer, which does not wait for the send. Received lines go through ProcessMessage, which
' updates ChannelStates and the players' preview flags. StopConnection drops the link and resets
' every channel state.
Imports System.Threading.Tasks
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Encoding.Text
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Hardware
Imports GaldeLio.MyriadMediaEngineCore6

Public Class AxiaMixer
	Inherits MixerInterface

#Region "Constructor"
	Public Sub New(mediaEngine As MediaEngine, hardwareManager As HardwareManager)
      MyBase.New(mediaEngine, hardwareManager)
   End Sub

   Protected Overrides Sub SetStatusDisplayLine(line As OtherDeviceBase.StatusDisplayLine, newState As HardCoreClient6.HardwareLineStateEnum, pulseDuration As TimeSpan)
      ' do nothing as this mixer does not actually have a display
	End Sub
#End Region

#Region "MixerInterface"
	' Channel 0 is unused: the console's channels 1 to 16 are the players' references.
	Private ReadOnly _NumberChannels As Int16 = 17
   Public Overrides ReadOnly Property NumberChannels() As Int16
      Get
         Return _NumberChannels
      End Get
   End Property

	''' <summary>
	''' No microphone channels are declared: the count is zero, so the start index of 0 marks no
	''' range.
	''' </summary>
	Private ReadOnly _FirstMicChannel As Int16 = 0
   Public Overrides ReadOnly Property FirstMicChannel() As Int16
      Get
         Return _FirstMicChannel
      End Get
   End Property

	Private ReadOnly _NumberMicChannels As Int16 = 0
   Public Overrides ReadOnly Property NumberMicChannels() As Int16
      Get
         Return _NumberMicChannels
      End Get
   End Property

	Private ReadOnly _FirstMyriadChannel As Int16 = 1
   Public Overrides ReadOnly Property FirstMyriadChannel() As Int16
      Get
         Return _FirstMyriadChannel
      End Get
   End Property

	Private ReadOnly _NumberMyriadChannels As Int16 = 16
   Public Overrides ReadOnly Property NumberMyriadChannels() As Int16
      Get
         Return _NumberMyriadChannels
      End Get
   End Property

	Private ReadOnly _MixerType As String = "Axia"
   Public Overrides ReadOnly Property MixerType() As String
      Get
         Return _MixerType
      End Get
   End Property

	''' <summary>
	''' Turns player actions into GPI writes for the player's channel, each change being sent as
	''' HHHHH followed by a pattern for the new state. A reference of 17 or more gives an index
	''' outside 0 to 16, so nothing is sent.
	''' </summary>
	Private Sub _MediaEngine_PreviewActionEvent(sender As MediaEngine, player As MediaPlayerBase, e As MediaPlayerState.PlayerEventArgs) Handles _MediaEngine.PreviewActionEvent
		With player
			' FirstMyriadChannel is 1, so the index equals the player reference. Player 3 gives
			' index 3, and player 16 gives 16.
			Dim channelIndex As Integer = FirstMyriadChannel + .Reference - 1
			If ModGeneral.IsInRange(channelIndex, 0, NumberChannels - 1) Then
				' Action 0 sends the same pattern that the Connected handler gives channels 1 to
				' 8.
				Select Case e.Action
					Case 0
						' pre-fade HHHHH LHHH
						SendToMixer($"GPI {ToInvariantString(channelIndex)} HHHHH")
						SendToMixer($"GPI {ToInvariantString(channelIndex)} xLxxH")
					Case 32, 48
						' In preview mode the channel gets the PFL pattern; otherwise the base
						' class is told the fader has no flags set before HLxxL goes out.
						If If(.PreviewMode, True, False) Then
							' PFL 
							SendToMixer($"GPI {ToInvariantString(channelIndex)} HHHHH")
							SendToMixer($"GPI {ToInvariantString(channelIndex)} xxLxL")
						Else
							ProcessFaderStateChangeNotification(channelIndex, Nothing)
							' OFF AIR
							SendToMixer($"GPI {ToInvariantString(channelIndex)} HHHHH")
							SendToMixer($"GPI {ToInvariantString(channelIndex)} HLxxL")
						End If
					' Stop mirrors the 32 and 48 case, but outside preview it reports the fader as
					' Open and sends LHxxL, swapping the first two pins.
					Case MediaPlayerState.PlayerEventArgs.ActionEnum.Stop
						If If(.PreviewMode, True, False) Then
							' PFL 
							SendToMixer($"GPI {ToInvariantString(channelIndex)} HHHHH")
							SendToMixer($"GPI {ToInvariantString(channelIndex)} xxLxL")
						Else
							ProcessFaderStateChangeNotification(channelIndex, ChannelState.FaderStateFlags.Open)
							' OFF AIR
							SendToMixer($"GPI {ToInvariantString(channelIndex)} HHHHH")
							SendToMixer($"GPI {ToInvariantString(channelIndex)} LHxxL")
						End If
					Case 8193
						' Sends only when the requested pre-fade state differs from the flag
						' ProcessMessage records from the console: with NewValue 5 and
						' IsPreFadeActive already True nothing is sent, and with it False the
						' second line is xxLxx.
						If ChannelStates(channelIndex).IsPreFadeActive <> (e.NewValue <> 0) Then
							' pre-fade HHHHH LHHH
							SendToMixer($"GPI {ToInvariantString(channelIndex)} HHHHH")
							SendToMixer($"GPI {ToInvariantString(channelIndex)} xx{If(e.NewValue <> 0, "L", "H")}xx")
						End If
				End Select
			End If
		End With
	End Sub
#End Region

#Region "TCPConnection"
	Private WithEvents _TcpConnection As TCPConnection

	''' <summary>
	''' Runs when the link comes up and sends a blank line, VER, ADD GPI, ADD GPO and LOGIN in that
	''' order; the VER reply is stored by ProcessMessage.
	''' </summary>
	Private Async Sub _TcpConnection_Connected(sender As TCPConnection, e As EventArgs) Handles _TcpConnection.Connected
		SendToMixer("")
      SendToMixer("VER")
      SendToMixer("ADD GPI")
      SendToMixer("ADD GPO")
      SendToMixer("LOGIN")
      ' Lets assume the external fader states (most solid state contacts are low when the fader state is closed. 
      Await Task.Delay(100)

      ' After the 100 ms pause, channels 1 to 8 are each set to the action 0 pattern.
      For index As Integer = 1 To 8
         SendToMixer($"GPI {ToInvariantString(index)} HHHHH")
         SendToMixer($"GPI {ToInvariantString(index)} xLxxH")
      Next
   End Sub

   ''' <summary>
   ''' The connection splits incoming text on vbNewLine, so each call carries one line.
   ''' </summary>
   Private Sub _TcpConnection_MessageReceived(sender As Object, e As TCPConnection.MessageEventArgs) Handles _TcpConnection.MessageReceived

      ProcessMessage(e.MessageText)

   End Sub
#End Region

#Region "Connection"
	''' <summary>
	''' Starts the send and returns at once; nothing is sent while the field is Nothing, which holds
	''' before StartConnectionAsync and after StopConnection.
	''' </summary>
	Private Sub SendToMixer(sendString As String)
		If _TcpConnection IsNot Nothing Then
			SendMessageInternalAsync(sendString).ConfigureAwait(False)
		End If
	End Sub

	''' <summary>
	''' The inner handler reports any send failure through ___BRDebug; the outer handlers only see
	''' exceptions raised by that reporting and drop them, so the returned task does not fault.
	''' </summary>
	Private Async Function SendMessageInternalAsync(message As String) As Task
		Try
			Try
				Await _TcpConnection.SendMessageAsync(message, True, Nothing).ConfigureAwait(False)
			Catch ex As Exception
				___BRDebug.ReportError("sending a string to the Axia Mixer", ex, True)
			End Try
		Catch ex As InvalidOperationException
			' ignore
		Catch ex As Exception
			' ignore
		End Try
	End Function

	''' <summary>
	''' Stops the link unless it is already disconnected and clears the field, so later SendToMixer
	''' calls are dropped. Each channel from 0 to 16 then has its fader flags cleared through the
	''' base class, its LED set off and FaderStateRecieved cleared, and MicLiveActive is reset.
	''' </summary>
	Private Sub StopConnection()
		EnterMethod()

		If _TcpConnection IsNot Nothing Then
			If _TcpConnection.Status <> TCPConnection.StatusEnum.Disconnected Then
				_TcpConnection.StopConnection()
			End If
			_TcpConnection = Nothing
		End If

		For index As Integer = 0 To NumberChannels - 1
			With ChannelStates(index)

				ProcessFaderStateChangeNotification(index, Nothing)
				.LedColor = ChannelState.LedColorEnum.Off
				.FaderStateRecieved = False
			End With
		Next

		MicLiveActive = False
		ExitMethod("Success")
	End Sub
#End Region

#Region "Mixer Behaviour"
	''' <summary>
	''' Fixed answers to the base class's behaviour questions: fader state, not channel buttons,
	''' drives triggers.
	''' </summary>
	Private ReadOnly _UseChannelButtonsAsTrigger As Boolean = False
   Protected Overrides ReadOnly Property UseChannelButtonsAsTrigger() As Boolean
      Get
         Return _UseChannelButtonsAsTrigger
      End Get
   End Property

	Private ReadOnly _AlwaysUseFaderStateAsTrigger As Boolean = True
   Protected Overrides ReadOnly Property AlwaysUseFaderStateAsTrigger() As Boolean
      Get
         Return _AlwaysUseFaderStateAsTrigger
      End Get
   End Property

	Private ReadOnly _SupportsBehaviourForceUseFaderState As Boolean = True
   Protected Overrides ReadOnly Property SupportsBehaviourForceUseFaderState() As Boolean
      Get
         Return _SupportsBehaviourForceUseFaderState
      End Get
   End Property

	Private ReadOnly _UseChannelStateForPreview As Boolean = False
	Protected Overrides ReadOnly Property UseChannelStateForPreview() As Boolean
		Get
			Return _UseChannelStateForPreview
		End Get
	End Property

#End Region

#Region "Mixer Specific Commands"
	''' <summary>
	''' Handles one line from the console. GPI, ERROR and unknown lines are ignored, VER lines store
	''' the firmware version, and GPO lines are decoded into fader or pre-fade changes for the
	''' channel they name.
	''' </summary>
	Public Sub ProcessMessage(message As String)
      If String.IsNullOrWhiteSpace(message) Then Return
      If message.StartsWith("GPI ", StringComparison.InvariantCultureIgnoreCase) Then
         ' ignore GPI acknowlegements
      ElseIf message.StartsWith("GPO ", StringComparison.InvariantCultureIgnoreCase) Then
         ' GPO 3 HLLLH
         '  If so we have an action from an external device, which we must deal with.
         '0.3 is pre-cue > LED is on >H
         '1.4 is cued
         Try
            Dim location As Integer = 0
            ' Channel text that is not a number makes Convert.ToInt32 throw, and the catch below
            ' drops the whole line.
            Dim channel As Integer = Convert.ToInt32(ParseLine(message, 4, " ", location, True, True))
            ' The GPO channel number is used directly as the ChannelStates and Players index, so
            ' only 1 to NumberPlayers is accepted.
            If IsInRange(channel, 1, _MediaEngine.MediaPlayers.NumberPlayers) Then
               ' The five-character key starts at location, and this range keeps Substring inside
               ' the message. For "GPO 3 HLLLH", 11 characters long, the upper bound is 6, so only
               ' location 6 passes and the key is HLLLH.
               If IsInRange(location, 6, message.Length - 5) Then
                  Dim key As String = message.Substring(location, 5)
                  If key > "" Then
                     ' Pins are tested in the order 3, 4, 2, so only the first low pin among them
                     ' acts. With HLLLH pin 3 is low, so the fader is opened if it was not, and
                     ' pins 4 and 2 are ignored.
                     If key(3).Equals("L"c) Then
                        'Off Air
                        If (ChannelStates(channel).FaderState And ChannelState.FaderStateFlags.Open) = 0 Then
                           ' Each fader change fires only on a transition, so repeated GPO lines
                           ' with the same pattern do nothing.
                           FaderOpened(channel, True, True)
                        End If
                     ElseIf key(4).Equals("L"c) Then
                        'On Air
                        If (ChannelStates(channel).FaderState And ChannelState.FaderStateFlags.Open) = ChannelState.FaderStateFlags.Open Then
                           FaderClosed(channel, False, False)
                        End If
                     ElseIf key(2).Equals("L"c) Then
                        'PFL
                        ChannelStates(channel).IsPreFadeActive = True

                        With _MediaEngine.MediaPlayers.Players(channel)
                           .RequestPreviewMode = True
                           ' Preview is switched on now only if the player is playing or
                           ' RestorePreviewOnFaderClose is set; otherwise just the request is
                           ' recorded.
                           If (.State.Status = MediaPlayerState.StatusEnum.Playing Or Behaviour.RestorePreviewOnFaderClose) And (Not .PreviewMode) Then
                              .PreviewMode = True
                           End If
                        End With
                     ElseIf key(2).Equals("H"c) Then
								' pre-fade L-xLx-xLL LLHHH
								'	Reference: LLLLL Fader
								'	0-> External Pre-cue >H
								'	1-> External Cue >H
								'	2-> External Pre-fade >L
								'	3-> External Off-Air >H
								'	4-> External On-Air >L
								'	5-> Reserved
								'	6-> Reserved
								'	7-> EAS state > L

								' Change to Pre-Fade off Or to nothing Or to mic off
								ChannelStates(channel).IsPreFadeActive = False

								' Reached when neither pin 3 nor pin 4 is low and pin 2 is high:
								' pre-fade is cleared and preview is turned off on that player.
								With _MediaEngine.MediaPlayers.Players(channel)
									.RequestPreviewMode = False
									If .PreviewMode Then
										.PreviewMode = False
									End If
								End With

							End If
                  End If
               End If
            End If
         Catch ex As Exception
            ' ignore
         End Try
      ElseIf message.StartsWith("ERROR ", StringComparison.InvariantCultureIgnoreCase) Then
         ' ignore error reports
      ElseIf message.StartsWith("VER ", StringComparison.InvariantCultureIgnoreCase) Then
         ' Keeps everything after the "VER " prefix as the firmware version.
         MixerFWVersion = message.Substring(4)
      End If
	End Sub

	Protected Overrides Sub SendLEDColor(index As Integer, value As ChannelState.LedColorEnum)
		' not used
	End Sub
#End Region

#Region "Overrides"
	''' <summary>
	''' Returns success once the connection object is built and its start has been called, without
	''' waiting for the link; the login and channel setup happen later in the Connected handler.
	''' </summary>
	Public Overrides Async Function StartConnectionAsync(isReconnecting As Boolean) As Task(Of BooleanResult)
		EnterMethod2()
		Await Task.CompletedTask
		_TcpConnection = New TCPConnection(___BRDebug.DebugMode = DebugMode.DetailedDebug) With {.MessageTerminator = vbNewLine, .StripLineFeeds = False}
		_TcpConnection.StartConnectionAsync(ConnectionSettings, 93, False)

		ExitMethod("Success")
		Return New BooleanResult(True)
	End Function

	''' <summary>
	''' The only await is on a completed task, so all of StopConnection runs before the returned
	''' task completes.
	''' </summary>
	Public Overrides Async Function StopConnectionAsync() As Task
		Await Task.CompletedTask
		StopConnection()

	End Function
#End Region

End Class
