Imports System.ComponentModel
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.CompilerServices
Imports System.Text
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Hardware

''' <summary>
''' Drives an eight-channel mixer. Channels 0 to 3 are mics and 4 to 7 are Myriad players. Fader
''' packets arrive over TCP port 2600 and are decoded in ProcessBytes. Favourite triggers arrive as
''' UDP broadcasts on port 2001. Player actions from the media engine are turned into LED colours.
''' Outgoing strings go through a queue that a one-shot timer drains one item at a time.
''' </summary>
Public Class AEQMixer
	Inherits MixerInterface
	Implements IDisposable

#Region "Declarations"
	''' <summary>
	''' The mic and Myriad ranges below split these eight channels. Mics use 0 to 3 and Myriad
	''' players use 4 to 7. ProcessBytes and the media-engine handler turn labels and player
	''' references into indexes with these values.
	''' </summary>
	Private _NumberChannels As Short = 8
	Private _FirstMicChannel As Short = 0
	Private _NumberMicChannels As Short = 4

	Private _FirstMyriadChannel As Short = 4
	Private _NumberMyriadChannels As Short = 4

	Private _MixerType As String = "AEQ"
#End Region

#Region "Properties"
	Public Overrides ReadOnly Property NumberChannels As Short
		Get
			Return _NumberChannels
		End Get
	End Property


	Public Overrides ReadOnly Property FirstMicChannel As Short
		Get
			Return _FirstMicChannel
		End Get
	End Property


	Public Overrides ReadOnly Property NumberMicChannels As Short
		Get
			Return _NumberMicChannels
		End Get
	End Property


	Public Overrides ReadOnly Property FirstMyriadChannel As Short
		Get
			Return _FirstMyriadChannel
		End Get
	End Property


	Public Overrides ReadOnly Property NumberMyriadChannels As Short
		Get
			Return _NumberMyriadChannels
		End Get
	End Property


	Public Overrides ReadOnly Property MixerType As String
		Get
			Return _MixerType
		End Get
	End Property

	''' <summary>
	''' Raises PropertyChanged only when a value actually changes, so setting OpenUdpPort to its
	''' current value stays silent.
	''' </summary>
	Public Class AeqConnectionSettings
		Implements INotifyPropertyChanged

		Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
		Protected Friend Sub NotifyPropertyChanged(propName As String)
			RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
		End Sub

		Private _OpenUdpPort As Boolean = True
		Public Property OpenUdpPort As Boolean
			Get
				Return _OpenUdpPort
			End Get
			Set(value As Boolean)
				If Not _OpenUdpPort.Equals(value) Then
					_OpenUdpPort = value
					NotifyPropertyChanged("OpenUdpPort")
				End If
			End Set
		End Property

	End Class


	Private _Settings As New AeqConnectionSettings

	''' <summary>
	''' AeqConnectionSettings does not override Equals, so this compares references. Assigning the
	''' same instance again raises no notification, while any other instance does.
	''' </summary>
	Public Property Settings As AeqConnectionSettings
		Get
			Return _Settings
		End Get
		Set(value As AeqConnectionSettings)
			If (_Settings Is Nothing) OrElse (Not _Settings.Equals(value)) Then
				_Settings = value
				NotifyPropertyChanged(NameOf(Settings))
			End If
		End Set
	End Property

#End Region

#Region "MyriadMediaEngine Events"
	''' <summary>
	''' Maps a player to its mixer channel as FirstMyriadChannel + Reference - 1. For example,
	''' Reference 1 gives channel 4 and Reference 4 gives channel 7. Reference 5 gives 8, which lies
	''' outside 0 to 7, so the event is ignored.
	''' </summary>
	Private Sub _MediaEngine_ActionEvent(sender As MediaEngine, player As MediaPlayerBase, e As MediaPlayerState.PlayerEventArgs) Handles _MediaEngine.ActionEvent

		Dim updatePlayer As MediaPlayerBase = player
		Dim channel As Integer = (Me.FirstMyriadChannel + updatePlayer.Reference - 1)
		If Not channel.IsInRange(0, Me.NumberChannels - 1) Then
			updatePlayer = Nothing
			Exit Sub
		End If

		'Stopped Because Closed
		If e.Action = GaldeLio.MyriadMediaEngineCore6.MediaPlayerState.PlayerEventArgs.ActionEnum.Stopped And updatePlayer.State.ClosingInProgress = True Then
			SetLEDColor(channel, ChannelState.LedColorEnum.Black)
			Exit Sub
		End If

		Select Case e.Action
			Case MediaPlayerState.PlayerEventArgs.ActionEnum.StoppedWithoutClosing
				SetLEDColor(channel, ChannelState.LedColorEnum.Black)
			Case MediaPlayerState.PlayerEventArgs.ActionEnum.PausedAtEnd, MediaPlayerState.PlayerEventArgs.ActionEnum.Paused
				SetLEDColor(channel, ChannelState.LedColorEnum.Blink)
			Case MediaPlayerState.PlayerEventArgs.ActionEnum.ResumeCue, MediaPlayerState.PlayerEventArgs.ActionEnum.Stopped
				' The LED colour depends on the section the playing player is in. PreRoll leaves
				' the LED unchanged. Players that are not playing also leave it unchanged.
				If updatePlayer.State.IsPlaying Then
					Select Case updatePlayer.State.CurrentSection
						Case MediaPlayerState.CurrentSectionEnum.PreRoll
						Case MediaPlayerState.CurrentSectionEnum.WaitA
							SetLEDColor(channel, ChannelState.LedColorEnum.WhiteBlink)
						Case MediaPlayerState.CurrentSectionEnum.WaitB
							SetLEDColor(channel, ChannelState.LedColorEnum.AmberBlink)
						Case MediaPlayerState.CurrentSectionEnum.Stopped
							SetLEDColor(channel, ChannelState.LedColorEnum.WhiteSolid)
						Case Else
							SetLEDColor(channel, ChannelState.LedColorEnum.AmberSolid)
					End Select
				End If
		End Select

		updatePlayer = Nothing
	End Sub

#End Region

#Region "Favourites"
	''' <summary>
	''' Set by the constructor. The UDP receive loop uses it to fire favourites, and it may be
	''' Nothing.
	''' </summary>
	Private WithEvents _Favourites As FavouritesModel
	''' <summary>
	''' Subtracted from the favourite number in a UDP message. With a base of 0, favourite 5 fires
	''' index 5.
	''' </summary>
	Private Const FAVOURITES_GPI_BASE As Integer = 0

	Private Sub _Favourites_CurrentSetChanged(sender As FavouritesModel, e As FavouritesModel.CurrentSetChangedEventArgs) Handles _Favourites.CurrentSetChanged

		Dim currentSet As FavouritesSet = e.FavouriteSet

	End Sub

	Private Sub _Favourites_CurrentSetFavouriteChanged(sender As FavouritesModel, e As FavouritesModel.CurrentSetKeyChangedEventArgs) Handles _Favourites.CurrentSetFavouriteChanged

	End Sub
#End Region

#Region "TCP Connection Code"

	Private WithEvents _TcpConnection As TCPConnection

	''' <summary>
	''' TCP data is passed straight to ProcessBytes. Bytes may arrive in fragments because the read
	''' buffer size is 1, so ProcessBytes accumulates them.
	''' </summary>
	Private Sub _TcpConnection_RawBytesRecieved(sender As TCPConnection, e As TCPConnection.BytesReceivedEventArgs) Handles _TcpConnection.RawBytesRecieved

		ProcessBytes(e.Bytes)
	End Sub

#End Region

#Region "UDP Connection Code"
	Private _UDPClient As UdpClient
	Private _UDPCancellationTokenSource As Threading.CancellationTokenSource
	''' <summary>
	''' Any previous listener is torn down first, so calling this twice never leaves two sockets
	''' bound. Port 0 means no listener. The function returns True even when binding fails, because
	''' the error is only reported.
	''' </summary>
	Private Function StartUdpClient(ByVal udpPort As Integer) As Boolean
		StopUdpClient()

		If udpPort = 0 Then Return True

		'AEQ traffic is via UDP, we can get local broadcasts on a specific port. The messages are used to fire favourites
		_UDPCancellationTokenSource = New System.Threading.CancellationTokenSource
		Try
			_UDPClient = New UdpClient(New IPEndPoint(IPAddress.Any, udpPort))
			Me.AcceptUdpConnections(_UDPClient, _UDPCancellationTokenSource.Token)
		Catch ex As Exception
			___BRDebug.ReportError(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.SettingUpAeqUdpConnectionToListenForUdpMessagesOnPortText, udpPort.ToInvariantString()), ex, False)
		End Try

		Return True
	End Function
	''' <summary>
	''' The token is cancelled before the client is closed, so the receive loop sees the
	''' cancellation when its pending receive ends.
	''' </summary>
	Private Function StopUdpClient() As Boolean

		If Me._UDPCancellationTokenSource IsNot Nothing Then
			_UDPCancellationTokenSource.Cancel()
			Me._UDPCancellationTokenSource = Nothing
		End If


		If (Me._UDPClient IsNot Nothing) Then
			Try
				Me._UDPClient.Close()
				Me._UDPClient.Dispose()
			Catch ex As Exception

			End Try

			Me._UDPClient = Nothing
		End If

		Return True

	End Function

	''' <summary>
	''' Expects a message of the form "AEQ_RUN:" followed by a favourite-number byte at index 8 and
	''' a non-zero trigger byte at index 9. Only numbers 1 to 20 fire a favourite. Any exception
	''' ends the loop, so no more messages are read until StartUdpClient runs again.
	''' </summary>
	Private Async Sub AcceptUdpConnections(client As UdpClient, ct As Threading.CancellationToken)
		Do Until ct.IsCancellationRequested
			Try
				Dim result As UdpReceiveResult = Await client.ReceiveAsync()
				Dim message As String = Encoding.ASCII.GetString(result.Buffer)

				If message > "" Then
					If Not message.StartsWith("AEQ_RUN:", StringComparison.CurrentCultureIgnoreCase) Then Continue Do

					Dim favouriteNumber As Short = Asc(message.Substring(8, 1))
					If CByte(Asc(message.Substring(9, 1)) <> 0) Then
						Select Case favouriteNumber
							Case 1 To 20
								Dim favouriteIndex As Integer = favouriteNumber - FAVOURITES_GPI_BASE
								If _Favourites IsNot Nothing Then
									_Favourites.FireFavouriteByIndex(favouriteNumber - FAVOURITES_GPI_BASE)
								End If
						End Select
					End If
				End If
			Catch ex As Exception
				Exit Do
			End Try
		Loop
	End Sub

#End Region

	''' <summary>
	''' Messages are queued only while a TCP connection object exists. Starting the timer schedules
	''' the send 100 ms later.
	''' </summary>
	Private Sub SendToMixer(sendString As String)
		If (_TcpConnection IsNot Nothing) Then
			_SendMessageQueue.Enqueue(sendString)
			_SendTimer.Start()
		End If
	End Sub

	Private WithEvents _SendTimer As Timers.Timer

	Private ReadOnly _SendMessageQueue As New System.Collections.Generic.Queue(Of String)
	''' <summary>
	''' Each tick sends one queued string and restarts the timer if more are waiting. A tick that
	''' finds the queue empty throws InvalidOperationException from Dequeue, which is ignored.
	''' </summary>
	Private Async Sub _SendTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles _SendTimer.Elapsed
		Try
			Dim nwQueueItem As String = _SendMessageQueue.Dequeue
			Try
				Await Me._TcpConnection.SendMessageAsync(nwQueueItem, True, Nothing)
			Catch ex As Exception
				___BRDebug.ReportError("sending a string to the AEQ Mixer", ex, True)
			End Try

			If _SendMessageQueue.HasItems() Then
				_SendTimer.Start()

			End If
		Catch exInvalidOp As InvalidOperationException
			'Do Nothing
		Catch ex As Exception

		End Try

	End Sub

	''' <summary>
	''' Opens the optional UDP listener and then starts the TCP connection without awaiting it. Each
	''' Myriad channel's stored LED colour is then replayed, 100 ms apart, so the send loop blocks
	''' the caller for about 400 ms.
	''' </summary>
	Public Overrides Async Function StartConnectionAsync(ByVal isReconnecting As Boolean) As System.Threading.Tasks.Task(Of GaldeLio.Common6.BooleanResult)
		___BRDebug.EnterMethod2()
		Await Task.CompletedTask

		If (Settings?.OpenUdpPort).GetValueOrDefault Then
			Me.StartUdpClient(2001) 'AEQ traffic is via UDP, we can get local broadcasts on a specific port. The messages are used to fire favourites
		End If

		Me._TcpConnection = New TCPConnection(___BRDebug.DebugMode = DebugMode.Debug) With {.ReadBufferSize = 1}
		Me._TcpConnection.StartConnectionAsync(Me.ConnectionSettings, 2600, False)


		For c As Integer = Me.FirstMyriadChannel To Me.FirstMyriadChannel + Me.NumberMyriadChannels - 1
			Me.SendLEDColor(c, Me.ChannelStates(c).LedColor)

			Threading.Thread.Sleep(100)
		Next

		___BRDebug.ExitMethod("Success")
		Return New Common6.BooleanResult(True)
	End Function

	Public Overrides Async Function StopConnectionAsync() As System.Threading.Tasks.Task
		Await Task.CompletedTask
		StopConnection()
	End Function

	''' <summary>
	''' Tears down TCP and UDP, then resets each channel to closed, black and "no fader state
	''' received", and clears mic-live. Math.Min keeps the loop within ChannelStates when that list
	''' holds fewer than NumberChannels entries.
	''' </summary>
	Private Sub StopConnection()
		___BRDebug.EnterMethod()

		If Me._TcpConnection IsNot Nothing Then
			If Me._TcpConnection.Status <> TCPConnection.StatusEnum.Disconnected Then
				Me._TcpConnection.StopConnection()
			End If

			Me._TcpConnection = Nothing
		End If

		Me.StopUdpClient()

		For c As Integer = 0 To Math.Min(Me.NumberChannels, Me.ChannelStates.Count) - 1
			Dim channelState As ChannelState = Me.ChannelStates(c)
			Me.ProcessFaderStateChangeNotification(c, Global.GaldeLio.MyriadPlayoutCore6.MixerInterface.ChannelState.FaderStateFlags.Closed)

			channelState.LedColor = Global.GaldeLio.MyriadPlayoutCore6.MixerInterface.ChannelState.LedColorEnum.Black
			channelState.FaderStateRecieved = False
		Next

		Me.MicLiveActive = False

		___BRDebug.ExitMethod("Success")
	End Sub


	''' <summary>
	''' Counts bytes held back while waiting for the rest of a packet.
	''' </summary>
	Public ReadOnly Property BufferCount As Integer
		Get
			Return _TcpBuffer.Count
		End Get
	End Property
	Private ReadOnly _TcpBuffer As New List(Of Byte)

	Protected Overrides ReadOnly Property UseChannelButtonsAsTrigger As Boolean = False
	Protected Overrides ReadOnly Property AlwaysUseFaderStateAsTrigger As Boolean = False
	Protected Overrides ReadOnly Property SupportsBehaviourForceUseFaderState As Boolean = True

	''' <summary>
	''' The buffer is parsed under a lock while at least 4 bytes remain. The first byte selects the
	''' packet type. An F packet has 4 bytes: F, fader index, state and checksum. C and S packets
	''' carry a label ending in a zero byte, followed by a state byte and a checksum. An incomplete
	''' C or S packet exits with its bytes kept for the next call. A bad checksum still consumes the
	''' packet.
	''' </summary>
	Public Sub ProcessBytes(newBytes() As Byte)
		SyncLock _TcpBuffer
			'Add the new bytes to the buffer
			_TcpBuffer.AddRange(newBytes)

			Do Until _TcpBuffer.Count < 4

				Select Case _TcpBuffer(0)
					Case Asc("F"c)
						Dim faderIndex As Byte = _TcpBuffer(1)
						Dim newState As Byte = _TcpBuffer(2)

						' For example, the bytes F, 2, 1 sum to 73, and 73 Xor &HAA gives 227. The
						' fader is opened only when the fourth byte is 227.
						If _TcpBuffer(3) = GetChecksum(_TcpBuffer.GetRange(0, 3).ToArray) Then
							If Not newState = 0 Then
								Me.FaderOpened(faderIndex, True, True)
							Else
								Me.FaderClosed(faderIndex, False, False)
							End If
						End If

						Me._TcpBuffer.RemoveRange(0, 4)
					Case Asc("C"c)


						' Finds the first zero byte in the buffer, which ends the label. The
						' packet is complete only once two more bytes, the state and the checksum,
						' have arrived.
						Dim indexOfCr As Integer = _TcpBuffer.FindIndex(Function(b) b = 0)
						If indexOfCr < 0 Then Exit Sub
						If Me._TcpBuffer.Count < indexOfCr + 3 Then Exit Sub

						' For the label "Myr 2", the zero byte sits at index 6. Bytes 1 to 5 form
						' the label, index 7 holds the state and index 8 holds the checksum over
						' bytes 0 to 7, so 9 bytes are removed.
						Dim labelBytes() As Byte = Me._TcpBuffer.GetRange(1, indexOfCr - 1).ToArray
						Dim label As String = ""
						If labelBytes.Count > 0 Then label = Encoding.ASCII.GetString(labelBytes)

						Dim faderState As Byte = Me._TcpBuffer(indexOfCr + 1)
						Dim checkSumPb As Integer = indexOfCr + 2

						If Me._TcpBuffer(checkSumPb) = GetChecksum(_TcpBuffer.GetRange(0, checkSumPb).ToArray) Then
							If label.StartsWith("Myr", StringComparison.CurrentCultureIgnoreCase) Then
								'update the myriads
								Dim myriadLabel As Double = Val(label.Split(" "c).LastOrDefault)

								' Val of the last space-separated word gives the player number.
								' "Myr 2" gives 2, which maps to channel 4 + 2 - 1 = 5. The number
								' must lie between 1 and the media engine's player count.
								If (_MediaEngine IsNot Nothing) AndAlso (myriadLabel > 0 And myriadLabel <= _MediaEngine.MediaPlayers.Players.Count) Then
									If Not faderState = 0 Then
										Me.FaderOpened(FirstMyriadChannel + myriadLabel - 1, True, True)
									Else
										Me.FaderClosed(FirstMyriadChannel + myriadLabel - 1, False, False)
									End If
								End If
							ElseIf label.StartsWith("Mic", StringComparison.CurrentCultureIgnoreCase) OrElse label.StartsWith("SMic", StringComparison.CurrentCultureIgnoreCase) Then
								Dim LiveLabel As Double = Val(label.Split(" "c).LastOrDefault)

								' Only the upper bound is checked here. "Mic 3" maps to channel 0
								' + 3 - 1 = 2.
								If LiveLabel <= Me.NumberMicChannels Then
									If Not faderState = 0 Then
										Me.FaderOpened(FirstMicChannel + LiveLabel - 1, True, True)
									Else
										Me.FaderClosed(FirstMicChannel + LiveLabel - 1, False, False)
									End If
								End If
							End If
						End If

						Me._TcpBuffer.RemoveRange(0, checkSumPb + 1)
					Case Asc("S"c)
						'It's a fader state packet

						Dim indexOfCr As Integer = _TcpBuffer.FindIndex(Function(b) b = 0)
						If indexOfCr < 0 Then Exit Sub
						If Me._TcpBuffer.Count < indexOfCr + 3 Then Exit Sub

						'Slider attributes are 1 (Open), 0 (Closed)
						Dim faderAttributes As Byte = Me._TcpBuffer(1)
						' The label starts at index 2 because byte 1 is the attribute byte.
						Dim faderLabelBytes() As Byte = Me._TcpBuffer.GetRange(2, indexOfCr - 1).ToArray
						Dim faderLabel As String = ""
						If faderLabelBytes.Count > 0 Then faderLabel = Encoding.ASCII.GetString(faderLabelBytes)

						Dim faderState As Byte = Me._TcpBuffer(indexOfCr + 1)
						Dim checkSumPb As Integer = indexOfCr + 2

						If Me._TcpBuffer(checkSumPb) = GetChecksum(_TcpBuffer.GetRange(0, checkSumPb).ToArray) Then
							'Now we try and find out what it affects
							If faderLabel.StartsWith("Myr", StringComparison.CurrentCultureIgnoreCase) Then
								'update the myriads
								Dim myriadLabel As Double = Val(faderLabel.Split(" "c).LastOrDefault)

								' For an S packet, the channel button press comes after the fader
								' opens but before the fader closes.
								If (_MediaEngine IsNot Nothing) AndAlso (myriadLabel > 0 And myriadLabel <= _MediaEngine.MediaPlayers.Players.Count) Then
									If Not faderState = 0 Then
										Me.FaderOpened(FirstMyriadChannel + myriadLabel - 1, True, True)
										Me.ChannelButtonPressed(FirstMyriadChannel + myriadLabel - 1, Nothing)
									Else
										Me.ChannelButtonPressed(FirstMyriadChannel + myriadLabel - 1, Nothing)
										Me.FaderClosed(FirstMyriadChannel + myriadLabel - 1, False, False)
									End If
								End If

							ElseIf faderLabel.StartsWith("Mic", StringComparison.CurrentCultureIgnoreCase) OrElse faderLabel.StartsWith("SMic", StringComparison.CurrentCultureIgnoreCase) Then
								Dim LiveLabel As Double = Val(faderLabel.Split(" "c).LastOrDefault)

								If LiveLabel <= Me.NumberMicChannels Then
									If Not faderState = 0 Then
										Me.FaderOpened(FirstMicChannel + LiveLabel - 1, True, True)
									Else
										Me.FaderClosed(FirstMicChannel + LiveLabel - 1, False, False)
									End If
								End If

								'Now we need to work out if the mic live mute should be on
								Dim micLiveActive As Boolean = False
								' Mic-live is recomputed from all mic channels after each mic
								' change. It stays active while any mic channel has its Open flag
								' set.
								For m As Integer = 1 To Me.NumberMicChannels

									If (Me.ChannelStates(FirstMicChannel + m - 1).FaderState And Global.GaldeLio.MyriadPlayoutCore6.MixerInterface.ChannelState.FaderStateFlags.Open) Then
										micLiveActive = True
										Exit For
									End If
								Next

								Me.MicLiveActive = micLiveActive
							End If
						End If

						Me._TcpBuffer.RemoveRange(0, checkSumPb + 1)
					' An unknown lead byte discards the whole buffer, so parsing starts again with
					' the next bytes received.
					Case Else
						Me._TcpBuffer.Clear()
				End Select
			Loop
		End SyncLock

	End Sub

	''' <summary>
	''' Adds all bytes, XORs the total with &amp;HAA and keeps the low 8 bits. For example, a sum of
	''' 300 (&amp;H12C) Xor &amp;HAA gives &amp;H186, which masks to &amp;H86 (134). An empty array
	''' gives 0.
	''' </summary>
	Public Function GetChecksum(bytes() As Byte) As Byte
		If bytes.Length = 0 Then Return 0

		Dim sum As Integer = 0

		For Each nwByte As Byte In bytes
			sum += nwByte
		Next

		Return (sum Xor &HAA) And &HFF
	End Function

	Protected Overrides Sub SendLEDColor(index As Integer, value As ChannelState.LedColorEnum)
	End Sub

	Public Sub New(ByVal mediaEngine As MediaEngine, ByVal hardwareManager As HardwareManager, ByVal favourites As FavouritesModel)
		MyBase.New(mediaEngine, hardwareManager)
		_Favourites = favourites

		' AutoReset is False, so each Elapsed runs once, and _SendTimer_Elapsed restarts the timer
		' only while items remain.
		_SendTimer = New Timers.Timer(100) With {.AutoReset = False}
	End Sub

	Protected Overrides Sub SetStatusDisplayLine(line As OtherDeviceBase.StatusDisplayLine, newState As HardCoreClient6.HardwareLineStateEnum, pulseDuration As TimeSpan)
		'Do nothing - not supported
	End Sub

	Private disposedValue As Boolean

	''' <summary>
	''' TCP shutdown errors are swallowed during disposal. disposedValue makes later calls do
	''' nothing.
	''' </summary>
	Protected Overridable Sub Dispose(disposing As Boolean)
		If Not Me.disposedValue Then
			If disposing Then

				If Me._TcpConnection IsNot Nothing Then
					If Me._TcpConnection.Status <> TCPConnection.StatusEnum.Disconnected Then
						Try
							Me._TcpConnection.StopConnection()
						Catch ex As Exception

						End Try
					End If

					Me._TcpConnection = Nothing
				End If


			End If

		End If
		Me.disposedValue = True
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
		Dispose(True)
	End Sub
End Class
