' Drives a mixing console over a TCP text protocol. On it, numbered SLIO points are subscribed to,
' reported back as SLIOEVENT level changes, and set with "<SLIO:n|LVL:0 or 1>" messages.
' StartConnectionAsync builds a map from player number to channel out of the SLIO channel
' settings, starts the connection and registers lamp indicator lines. When the connection comes
' up, the Connected handler reads device info, subscribes to every configured SLIO and sets lamps
' to match each player. Incoming events become fader open/close, preview, log go/dump and
' on-air-control requests, and media engine actions and on/off writes send lamp messages back.
' Both send methods share one semaphore, and replies pass from the receive handler to the waiting
' sender through a shared queue.
Imports System.Collections.Concurrent
Imports GaldeLio.Common6
Imports GaldeLio.HardCoreClient6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.UI
Imports GaldeLio.MyriadPlayoutCore6.Hardware
Imports GaldeLio.MyriadMediaEngineCore6
Imports Newtonsoft.Json
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Timers
Imports GaldeLio.MyriadDatabaseCore6

Namespace Mixers.Wheatstone

    Public Class WheatstoneMixer
        Inherits MixerInterface

#Region "Settings"
        ''' <summary>
        ''' Defaults used until ConnectionSettings is assigned; the setter writes the backing fields
        ''' of these auto-properties directly so the counts follow the configured SLIO channels.
        ''' </summary>
        Public Overrides ReadOnly Property NumberChannels As Short = 8
        Public Overrides ReadOnly Property FirstMicChannel As Short = 0
        Public Overrides ReadOnly Property NumberMicChannels As Short = 0
        Public Overrides ReadOnly Property FirstMyriadChannel As Short = 0
        Public Overrides ReadOnly Property NumberMyriadChannels As Short = 32
        Public Overrides ReadOnly Property MixerType As String = "Wheatstone"
        Private _ConnectionSettings As New WheatstoneConnectionSettings()
        ''' <summary>
        ''' Keyed by 1-based player number (SlioChannelSettings.PlayerNumber); each value holds the
        ''' 0-based mixer channel index, that channel's state and its SLIO settings. Rebuilt by
        ''' every StartConnectionAsync and read by the receive, media action, connected and on/off
        ''' handlers.
        ''' </summary>
        Private ReadOnly _MyriadChannelsByPlayer As New Dictionary(Of Integer, WheatStoneChannel)

        Public Overrides Property ConnectionSettings As String
            Get
                ' The getter serialises the live settings object, so StartConnectionAsync gets a
                ' fresh copy each time it reads this property.
                Return JsonConvert.SerializeObject(_ConnectionSettings)
            End Get
            Set(value As String)
                Try
                    ' A JSON "null" deserialises to Nothing and is replaced by default settings;
                    ' any exception skips the whole update, leaving the previous settings and
                    ' channel counts in place.
                    Dim newConnectionSettings As WheatstoneConnectionSettings = CType(JsonConvert.DeserializeObject(value, GetType(WheatstoneConnectionSettings)), WheatstoneConnectionSettings)
                    If newConnectionSettings Is Nothing Then
                        newConnectionSettings = New WheatstoneConnectionSettings
                    End If
                    _ConnectionSettings = newConnectionSettings
                    ' One mixer channel per configured SLIO channel; the mic range is empty, so
                    ' the playout channels start at index 0.
                    _NumberChannels = CShort(_ConnectionSettings.SlioChannels.Count)
                    _FirstMicChannel = 0
                    _NumberMicChannels = 0
                    _FirstMyriadChannel = CShort(FirstMicChannel + NumberMicChannels)
                    _NumberMyriadChannels = CShort(_ConnectionSettings.SlioChannels.Count)
                    ' The playout channel count is capped at the number of media players, e.g. 40
                    ' SLIO channels with 32 players gives 32 playout channels while NumberChannels
                    ' stays 40.
                    If _NumberMyriadChannels > _MediaEngine.MediaPlayers.NumberPlayers Then
                        _NumberMyriadChannels = CShort(_MediaEngine.MediaPlayers.NumberPlayers)
                    End If

                    ' now tell anything that is connected that the settings have changed
                    NotifyPropertyChanged()
                Catch ex As Exception
                    ' ignore errors
                End Try
            End Set
        End Property

#End Region

#Region "Connection"
        ''' <summary>
        ''' Created in StartConnectionAsync and cleared in StopConnection; being WithEvents, each
        ''' new instance gets the Handles methods below wired to it.
        ''' </summary>
        Private WithEvents _TcpConnection As TCPConnection
        ''' <summary>
        ''' Created by the Connected handler with AutoReset off, restarted after each keep-alive
        ''' probe and disposed on disconnect.
        ''' </summary>
        Private WithEvents _KeepAliveTimer As Timers.Timer
        ''' <summary>
        ''' Carries each raw received text from the receive handler to
        ''' SendMessageAndReadResponseAsync, which empties it before sending and then polls it for
        ''' the first new entry.
        ''' </summary>
        Private ReadOnly _ResponseQueue As New ConcurrentQueue(Of String)
        ''' <summary>
        ''' Count of one: only one send to the console runs at a time; both send methods wait up to
        ''' 5 seconds for it and release it in their Finally block.
        ''' </summary>
        Private _SendInProgressSemaphore As New SemaphoreSlim(1)
        ''' <summary>
        ''' Held for the whole of StartConnectionAsync so two starts cannot rebuild the channel map
        ''' and connection at the same time.
        ''' </summary>
        Private _Connecting As New SemaphoreSlim(1)

#End Region

#Region "Messaging"
        ''' <summary>
        ''' Processes incoming messages from the connection
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        Private Sub _TcpConnection_MessageReceived(sender As Object, e As TCPConnection.MessageEventArgs) Handles _TcpConnection.MessageReceived
            ' Blank messages are neither parsed nor queued for a waiting sender.
            If Not String.IsNullOrWhiteSpace(e.MessageText) Then
                ' A received text may hold several lines separated by carriage returns; each line
                ' is parsed on its own.
                Dim messages As String() = e.MessageText.Split(vbCr)

                For Each message In messages
                    If Not String.IsNullOrWhiteSpace(message) Then
                        ' The leading "<" is removed so that the text before the first ":" is the
                        ' event code, e.g. "SLIOEVENT".
                        If message.StartsWith("<") Then
                            message = message.Substring(1)
                        End If

                        Dim startLocation As Integer = 0
                        ' messageText is taken only when startLocation has moved past 0; otherwise
                        ' it stays empty and the regex below cannot match.
                        Dim code As String = ParseLine(message, 0, ":", startLocation, True, True)
                        Dim messageText As String = ""
                        If startLocation > 0 Then
                            messageText = message.Substring(startLocation)
                        End If

                        ' we only care about message from slios that we have subbed to
                        If code = "SLIOEVENT" Then
                            Try
                                ' now we just need to check if there are any mixer channels queued
                                Dim rxSlioMessage As Regex = New Regex("(\d+)\|LVL:(\d+)")
                                Dim slioMessage As Match = rxSlioMessage.Match(messageText)
                                If slioMessage.Success Then
                                    Dim slioNumber As Integer = Integer.Parse(slioMessage.Groups(1).Value)
                                    Dim value As Integer = Integer.Parse(slioMessage.Groups(2).Value)

                                    ' SLIO 0 is ignored, in line with the rest of the class
                                    ' treating 0 as "not configured".
                                    If slioNumber > 0 Then
                                        ' get the player number
                                        Dim channelItem = _MyriadChannelsByPlayer.Where(Function(c) c.Value.SlioChannelSettings.GetOutputIds.Contains(slioNumber)).FirstOrDefault
                                        If channelItem.Value IsNot Nothing Then
                                            With channelItem.Value.SlioChannelSettings
                                                ' On the start SLIO, any non-zero level opens the
                                                ' fader on the 0-based channel (key - 1). Level 0
                                                ' closes it only when the channel has no off-status
                                                ' SLIO configured.
                                                If .StartActionSlio = slioNumber Then
                                                    If value Then
                                                        FaderOpened(channelItem.Key - 1, True, True)
                                                    Else
                                                        If .OffStatusSlio = 0 Then
                                                            FaderClosed(channelItem.Key - 1, True, False)
                                                        End If
                                                    End If
                                                ' On the stop SLIO only a non-zero level acts; its
                                                ' release is ignored.
                                                ElseIf .StopActionSlio = slioNumber Then
                                                    If value Then
                                                        FaderClosed(channelItem.Key - 1, True, False)
                                                    End If
                                                ElseIf .PreviewActionSlio = slioNumber Then
                                                    If value Then
                                                        ' we need to send a preview message for the current media
                                                        Dim player As MediaPlayerBase = _MediaEngine.MediaPlayers.Players(channelItem.Key)
                                                        ' The null-conditional chain makes a missing player,
                                                        ' state or media item do nothing.
                                                        If player?.State?.MediaItem IsNot Nothing Then
                                                            My.Application.PreviewMediaItemHandler(Nothing, New IViewTileMediaPreviewSource.PreviewMediaItemEventArgs(-1, player.State.MediaItem.MediaId))
                                                        End If
                                                    End If
                                                End If
                                            End With
                                        Else
                                            ' SLIOs not tied to a channel are matched against the
                                            ' global log-go, log-dump and on-air-control numbers,
                                            ' and only the first active station is acted on.
                                            If _ConnectionSettings.LogGoSlioNumber.Equals(slioNumber) Then
                                                If value Then
                                                    My.Application?.ActiveStations?.FirstOrDefault.Value?.Qae?.GoPressedAsync(21)
                                                End If
                                            ElseIf _ConnectionSettings.LogDumpSlioNumber.Equals(slioNumber) Then
                                                If value Then
                                                    My.Application?.ActiveStations?.FirstOrDefault.Value?.Qae?.DumpItemAsync(0, 0, True)
                                                End If
                                            ElseIf _ConnectionSettings.RequestOnAirControlSlioNumber.Equals(slioNumber) Then
                                                ' On-air control follows the level both ways: a
                                                ' non-zero level requests control and 0 releases it.
                                                Dim activeStation As ActiveStationInfo = My.Application?.ActiveStations?.FirstOrDefault.Value
                                                If activeStation IsNot Nothing Then
                                                    If value Then
                                                        activeStation.OnAir?.RequestOnAirControl(OnAirControl.RequestReasonEnum.ControllerRequest, True)
                                                    Else
                                                        activeStation.OnAir?.ReleaseOnAirControl(OnAirControl.ReleaseReasonEnum.ControllerRelease, True)
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Catch ex As Exception
                                ' don't do anything usefull here
                            End Try
                        End If
                    End If
                Next

                ' Every non-blank received text, events included, is queued whole, so the reply a
                ' sender dequeues is simply the first text that arrived after it sent.
                _ResponseQueue.Enqueue(e.MessageText)
            End If
        End Sub

        ''' <summary>
        ''' The keep-alive timer is dropped on disconnect and recreated in the Connected handler;
        ''' setting the field to Nothing turns the `_KeepAliveTimer?.Start()` in the elapsed handler
        ''' into a no-op.
        ''' </summary>
        Private Sub _TcpConnection_Disconnected(sender As TCPConnection, e As EventArgs) Handles _TcpConnection.Disconnected
            EnterMethod()

            _KeepAliveTimer?.Stop()
            _KeepAliveTimer?.Dispose()
            _KeepAliveTimer = Nothing

            ExitMethod()
        End Sub

#End Region

#Region "Connector Lines"
        ''' <summary>
        ''' Rebuilds the status lines so that the log-running, log-stopped and on-air-controller
        ''' indicators each drive their own SLIO lamp through SetStatusDisplayLine; all three are
        ''' indicator-only, with control SLIO 0.
        ''' </summary>
        Private Sub SetupButtons()
            Try
                StatusDisplayLines.Clear()
                Dim wheatstoneButton As New WheatstoneButton(WheatstoneButton.ControlEnum.IndicatorOnly, 0, WheatstoneButton.IndicatorEnum.LogIsRunningStatus, _ConnectionSettings.LogIsRunningSlioNumber)
                Dim qaeStatus As New QaeStatus(QaeStatus.DisplayEnum.IsRunning, -1)
                AddStatusDisplayLine(New OtherDeviceBase.StatusDisplayLine(Me, qaeStatus, wheatstoneButton, 0))

                wheatstoneButton = New WheatstoneButton(WheatstoneButton.ControlEnum.IndicatorOnly, 0, WheatstoneButton.IndicatorEnum.LogIsStoppedStatus, _ConnectionSettings.LogIsStoppedSlioNumber)
                qaeStatus = New QaeStatus(QaeStatus.DisplayEnum.IsStopped, -1)
                AddStatusDisplayLine(New OtherDeviceBase.StatusDisplayLine(Me, qaeStatus, wheatstoneButton, 0))

                wheatstoneButton = New WheatstoneButton(WheatstoneButton.ControlEnum.IndicatorOnly, 0, WheatstoneButton.IndicatorEnum.IsOnAirControllerStatus, _ConnectionSettings.IsOnAirControllerSlioNumber)
                Dim onAirStatus As New OACStatus(OACStatus.DisplayEnum.IsPlayoutOnAirController)
                AddStatusDisplayLine(New OtherDeviceBase.StatusDisplayLine(Me, onAirStatus, wheatstoneButton, 0))
            Catch ex As Exception
                ' A failure is reported without being rethrown, so the connection start still goes
                ' ahead with whatever lines were added.
                ReportError(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.AddingButtonConfigurationToWheatstoneMixerText, ex, False)
            End Try
        End Sub

#End Region

#Region "Start/Stop Connection"

        ''' <summary>
        ''' Drops the connection and then resets local state: every channel gets no fader flags, its
        ''' LED off and FaderStateRecieved cleared, and mic live is turned off.
        ''' </summary>
        Private Sub StopConnection()
            If _TcpConnection IsNot Nothing Then
                _TcpConnection?.StopConnection()
                _TcpConnection = Nothing
            End If

            ' reset all commands and LEDs to off
            For i = 0 To NumberChannels - 1
                ' Loops over 0 to NumberChannels - 1, so ChannelStates must hold at least
                ' NumberChannels entries.
                Dim state As ChannelState = ChannelStates(i)
                ProcessFaderStateChangeNotification(i, ChannelState.FaderStateFlags.None)
                state.LedColor = ChannelState.LedColorEnum.LedOff
                state.FaderStateRecieved = False
            Next

            MicLiveActive = False
        End Sub

#End Region

#Region "Channel State Handling"

        Protected Overrides ReadOnly Property UseChannelButtonsAsTrigger As Boolean = False
        Protected Overrides ReadOnly Property AlwaysUseFaderStateAsTrigger As Boolean = False
        Protected Overrides ReadOnly Property SupportsBehaviourForceUseFaderState As Boolean = True
        Protected Overrides ReadOnly Property FaderOpenIsOnOff As Boolean = False
        Protected Overrides ReadOnly Property UseChannelStateForPreview As Boolean = False

#End Region

#Region "Channel LED Handling"
        Protected Overrides Sub SendLEDColor(index As Integer, value As ChannelState.LedColorEnum)
            ' nothing to do, the faders have no LEDs and it will all be handled generically by the Hardware Connector
        End Sub

#End Region

        ''' <summary>
        ''' The media engine passed here is the one whose ActionEvent and players this class uses
        ''' through _MediaEngine.
        ''' </summary>
        Public Sub New(mediaEngine As MediaEngine, hardwareManager As HardwareManager)
            MyBase.New(mediaEngine, hardwareManager)
        End Sub

#Region "WheatstoneButton Class"
        ''' <summary>
        ''' Indicator line that pairs a control kind and control SLIO with an LED indicator and its
        ''' SLIO. LedState caches the last lamp state sent, so SetStatusDisplayLine can skip
        ''' repeats.
        ''' </summary>
        Friend Class WheatstoneButton
            Inherits OtherDeviceLineBase

            Public IsPressed As Boolean
            Friend LedState As HardwareLineStateEnum = HardwareLineStateEnum.LedOff
            Public Actions As OtherDeviceLineActions

            ''' <summary>
            ''' Private; it is used only through MyClass.New in the public constructor.
            ''' </summary>
            Private Sub New()
            End Sub

            Public Sub New(controlItem As ControlEnum, controlSlioNumber As Integer, ledIndicator As IndicatorEnum, ledSlioNumber As Integer)
                MyClass.New
                ' ControlItem is a read-only auto-property, so it is set through its backing
                ' field.
                _ControlItem = controlItem
                Me.ControlSlioNumber = controlSlioNumber
                Me.LedIndicator = ledIndicator
                Me.LedSlioNumber = ledSlioNumber
            End Sub

            ''' <summary>
            ''' Gives the control item name, which SetStatusDisplayLine writes into its trace text.
            ''' </summary>
            Public Overrides Function ToString() As String
                Return $"{ControlItem.ToString()}"
            End Function

            ''' <summary>
            ''' SetStatusDisplayLine casts this value to Integer to build its id list, so the member
            ''' order fixes those ids (IndicatorOnly = 0).
            ''' </summary>
            Public Enum ControlEnum
                IndicatorOnly
                DumpButton
                GoButton
            End Enum

            Public Enum IndicatorEnum
                LogIsRunningStatus
                LogIsStoppedStatus
                IsOnAirControllerStatus
            End Enum

            Public ReadOnly Property ControlItem As ControlEnum
            Public ControlSlioNumber As Integer

            Public Property LedIndicator As IndicatorEnum
            Public Property LedSlioNumber As Integer

            ''' <summary>
            ''' Ignores displayReference and returns the cached lamp state.
            ''' </summary>
            Public Overrides Function GetState(displayReference As Integer) As HardwareLineStateEnum
                Return LedState
            End Function
        End Class

#End Region

#Region "Play/stop audio from Myriad"
        ''' <summary>
        ''' Builds one message that sets the on-status lamp to newState and the off-status lamp to
        ''' its inverse. For example, with on SLIO 5, off SLIO 6 and newState True it sends
        ''' "&lt;SLIO:5|LVL:1&gt;&lt;SLIO:6|LVL:0&gt;". Returns a failure when the player is not
        ''' mapped or neither SLIO is set.
        ''' </summary>
        Public Overrides Async Function WriteMyriadChannelOnOffAsync(playerNumber As Integer, newState As Boolean) As Task(Of BooleanResult)
            Try
                Dim channel As WheatStoneChannel = Nothing
                If Not _MyriadChannelsByPlayer.TryGetValue(playerNumber, channel) Then
                    Return New BooleanResult(False) With {.FailMessage = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.PlayerChannelNotFoundText}
                End If

                Dim messageToSend As String = ""
                If channel.SlioChannelSettings.OnStatusSlio > 0 Then
                    messageToSend &= $"<SLIO:{channel.SlioChannelSettings.OnStatusSlio}|LVL:{If(newState, 1, 0)}>"
                End If
                If channel.SlioChannelSettings.OffStatusSlio > 0 Then
                    messageToSend &= $"<SLIO:{channel.SlioChannelSettings.OffStatusSlio}|LVL:{If(Not newState, 1, 0)}>"
                End If

                If String.IsNullOrWhiteSpace(messageToSend) Then
                    Return New BooleanResult(False) With {.FailMessage = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.PlayerChannelHasNoOnOffSlioSettingsText}
                End If

                ' The send's BooleanResult is not used; the local fader state below is updated
                ' whatever it returns.
                Await SendMessageIgnoreResponseAsync(messageToSend)

                ' Only the SignalOn bit is changed; the other fader flags keep their current
                ' values.
                Dim faderState As ChannelState.FaderStateFlags = channel.ChannelState.FaderState
                If newState Then
                    ' we a turning the channel on
                    faderState = faderState Or ChannelState.FaderStateFlags.SignalOn
                Else
                    ' we are turning the channel off
                    faderState = faderState And (Not ChannelState.FaderStateFlags.SignalOn)
                End If

                ProcessFaderStateChangeNotification(channel.MixerChannelIndex, faderState)

                Return BooleanResult.TrueResult

            Catch ex As Exception
                Dim failMessage As String = ReportError("turning the channel on/off", ex, True, False)
                Return New BooleanResult(failMessage, ex)
            End Try
        End Function

#End Region


#Region "Myriad Engine"

#Region "Media Event Handling"
        ''' <summary>
        ''' Keeps the console lamps and local fader state in step with player actions. Start and
        ''' Complete clear the fader flags; Complete lights the off lamp, while Start darkens both.
        ''' Stop acts only on a channel signalled on, and fade-to-play sets SignalOn and Open and
        ''' lights the on lamp.
        ''' </summary>
        Private Async Sub _MediaEngine_ActionEvent(sender As MediaEngine, player As MediaPlayerBase, e As MediaPlayerState.PlayerEventArgs) Handles _MediaEngine.ActionEvent
            ' Actions from players without a mapped SLIO channel are ignored.
            If _MyriadChannelsByPlayer.ContainsKey(player.Reference) Then
                Dim channel As WheatStoneChannel = _MyriadChannelsByPlayer(player.Reference)
                ' The action's lamps go in one message, so that those of two actions raised back to
                ' back (Start, then FadeToPlayCommand) are sent in turn and don't interleave.
                Dim lamps As String = ""
                Select Case e.Action
                    Case MediaPlayerState.PlayerEventArgs.ActionEnum.Start
                        ProcessFaderStateChangeNotification(channel.MixerChannelIndex, ChannelState.FaderStateFlags.None)
                        If channel.SlioChannelSettings.OffStatusSlio > 0 Then
                            lamps &= $"<SLIO:{channel.SlioChannelSettings.OffStatusSlio}|LVL:0>"
                        End If
                        If channel.SlioChannelSettings.OnStatusSlio <> 0 Then
                            lamps &= $"<SLIO:{channel.SlioChannelSettings.OnStatusSlio}|LVL:0>"
                        End If

                    Case MediaPlayerState.PlayerEventArgs.ActionEnum.Complete
                        ProcessFaderStateChangeNotification(channel.MixerChannelIndex, ChannelState.FaderStateFlags.None)
                        If channel.SlioChannelSettings.OffStatusSlio > 0 Then
                            lamps &= $"<SLIO:{channel.SlioChannelSettings.OffStatusSlio}|LVL:1>"
                        End If
                        If channel.SlioChannelSettings.OnStatusSlio <> 0 Then
                            lamps &= $"<SLIO:{channel.SlioChannelSettings.OnStatusSlio}|LVL:0>"
                        End If

                    Case MediaPlayerState.PlayerEventArgs.ActionEnum.Stop, MediaPlayerState.PlayerEventArgs.ActionEnum.StopCommand
                        If channel.ChannelState.FaderState.HasFlag(ChannelState.FaderStateFlags.SignalOn) Then
                            ProcessFaderStateChangeNotification(channel.MixerChannelIndex, ChannelState.FaderStateFlags.None)
                            If channel.SlioChannelSettings.OffStatusSlio > 0 Then
                                lamps &= $"<SLIO:{channel.SlioChannelSettings.OffStatusSlio}|LVL:1>"
                            End If
                            If channel.SlioChannelSettings.OnStatusSlio <> 0 Then
                                lamps &= $"<SLIO:{channel.SlioChannelSettings.OnStatusSlio}|LVL:0>"
                            End If
                        End If

                    Case MediaPlayerState.PlayerEventArgs.ActionEnum.FadeToPlayCommand
                        ' Fade-to-play acts only if the channel is not already signalled on, so a
                        ' repeat command sends nothing. The channel signalled on is live for the stop key.
                        If Not channel.ChannelState.FaderState.HasFlag(ChannelState.FaderStateFlags.SignalOn) Then
                            ProcessFaderStateChangeNotification(channel.MixerChannelIndex, ChannelState.FaderStateFlags.SignalOn Or ChannelState.FaderStateFlags.Open)
                            If channel.SlioChannelSettings.OnStatusSlio <> 0 Then
                                lamps &= $"<SLIO:{channel.SlioChannelSettings.OnStatusSlio}|LVL:1>"
                            End If
                            If channel.SlioChannelSettings.OffStatusSlio > 0 Then
                                lamps &= $"<SLIO:{channel.SlioChannelSettings.OffStatusSlio}|LVL:0>"
                            End If
                        End If
                End Select
                ' Nothing is sent when the action built no lamp text, e.g. a Stop on a channel not
                ' signalled on.
                If lamps <> "" Then Await SendMessageIgnoreResponseAsync(lamps)
            End If
        End Sub

#End Region
#End Region

#Region "Keep Alive"

        ''' <summary>
        ''' Sends a keep alive message.  This is usually ignored, but will generate an error if the connection is no longer open
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        Private Async Sub _KeepAliveTimer_Elapsed(sender As Object, e As ElapsedEventArgs) Handles _KeepAliveTimer.Elapsed
            ' Sends an empty "<>" frame and waits up to 5 seconds for any reply. Because AutoReset
            ' is off, the timer is restarted only after that wait, so probes come at least 50
            ' seconds apart.
            Await SendMessageAndReadResponseAsync("<>")
            _KeepAliveTimer?.Start()
        End Sub

#End Region

#Region "Connection handling"
        ''' <summary>
        ''' Initiates the connection
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Private Async Sub _TcpConnection_Connected(sender As TCPConnection, e As EventArgs) Handles _TcpConnection.Connected
            ' Runs once the link is up: it starts keep-alives, reads device identity, subscribes
            ' to the SLIOs and pushes the current lamp state of each mapped player.
            EnterMethod()

            ' A one-shot timer; Enabled = True starts it and the elapsed handler re-arms it.
            _KeepAliveTimer = New Timers.Timer() With {.AutoReset = False, .Interval = 50000, .Enabled = True}

            ' The first reply item, minus its first four characters, is searched for the NAME,
            ' MODEL and VERSION fields, which use ":" and "," separators, to build MixerFWVersion.
            Dim systemResponse As ObjectResult(Of List(Of String)) = Await SendMessageAndReadResponseAsync("<SYS?>")
            If systemResponse?.Result?.HasItems Then
                Dim deviceInfo As String = systemResponse?.Result(0)
                If deviceInfo.Length > 4 Then deviceInfo = deviceInfo.Substring(4)
                MixerFWVersion = $"{GetStringSection2(deviceInfo, "NAME", ":", False, ",", True)} Model: {GetStringSection2(deviceInfo, "MODEL", ":", False, ",", True)} v{GetStringSection2(deviceInfo, "VERSION", ":", False, ",", True)}"
            End If

            ' link the SLIOs to the myriad channels
            Dim slios As List(Of Integer) = _MyriadChannelsByPlayer.Values.SelectMany(Function(c) c.SlioChannelSettings.GetOutputIds).Distinct.ToList
            If _ConnectionSettings.LogGoSlioNumber > 0 Then slios.Add(_ConnectionSettings.LogGoSlioNumber)
            If _ConnectionSettings.LogDumpSlioNumber > 0 Then slios.Add(_ConnectionSettings.LogDumpSlioNumber)
            If _ConnectionSettings.RequestOnAirControlSlioNumber > 0 Then slios.Add(_ConnectionSettings.RequestOnAirControlSlioNumber)
            ' All subscriptions go in one message at level 1, e.g. SLIOs 3 and 7 give
            ' "<SLIOSUB:3|LVL:1><SLIOSUB:7|LVL:1>".
            Dim message As String = ""
            For Each slio In slios
                message &= $"<SLIOSUB:{slio.ToInvariantString}|LVL:1>"
            Next
            Dim result As ObjectResult(Of List(Of String)) = Await SendMessageAndReadResponseAsync(message)

            ' Restores lamps for each mapped player. A playing player gets the on lamp lit and the
            ' off lamp dark, a loaded idle player the off lamp lit, and an empty player both dark.
            ' Each lamp is sent as its own message.
            For Each mediaPlayer In _MediaEngine.MediaPlayers.Players
                If _MyriadChannelsByPlayer.ContainsKey(mediaPlayer.Key) Then
                    Dim channel As WheatStoneChannel = _MyriadChannelsByPlayer.Item(mediaPlayer.Key)
                    If mediaPlayer.Value.State.HasContent Then
                        If mediaPlayer.Value.State.IsPlaying Then
                            If channel.SlioChannelSettings.OffStatusSlio > 0 Then Await SendMessageIgnoreResponseAsync($"<SLIO:{channel.SlioChannelSettings.OffStatusSlio}|LVL:0>")
                            If channel.SlioChannelSettings.OnStatusSlio > 0 Then Await SendMessageIgnoreResponseAsync($"<SLIO:{channel.SlioChannelSettings.OnStatusSlio}|LVL:1>")

                        Else
                            If channel.SlioChannelSettings.OffStatusSlio > 0 Then Await SendMessageIgnoreResponseAsync($"<SLIO:{channel.SlioChannelSettings.OffStatusSlio}|LVL:1>")
                            If channel.SlioChannelSettings.OnStatusSlio > 0 Then Await SendMessageIgnoreResponseAsync($"<SLIO:{channel.SlioChannelSettings.OnStatusSlio}|LVL:0>")
                        End If

                    Else
                        If channel.SlioChannelSettings.OffStatusSlio > 0 Then Await SendMessageIgnoreResponseAsync($"<SLIO:{channel.SlioChannelSettings.OffStatusSlio}|LVL:0>")
                        If channel.SlioChannelSettings.OnStatusSlio > 0 Then Await SendMessageIgnoreResponseAsync($"<SLIO:{channel.SlioChannelSettings.OnStatusSlio}|LVL:0>")

                    End If
                End If
            Next

            ExitMethod()
        End Sub

#End Region

#Region "Send Message To TCP connection"
        ''' <summary>
        ''' Sends the message to Wheatstone.  Waits for a response.
        ''' If there is more than one response, waits a period and sends the responses back as a list        ''' 
        ''' </summary>
        ''' <param name="message">Text to send</param>
        ''' <returns></returns>
        Private Async Function SendMessageAndReadResponseAsync(message As String) As Task(Of ObjectResult(Of List(Of String)))
            EnterMethod(message)
            ' ensure we don't have 2 sends running at once
            If Not Await _SendInProgressSemaphore.WaitAsync(5000) Then
                ' Returning before the Try means the Finally does not release a semaphore this
                ' call never acquired.
                ExitMethod("Failed to get semaphore")
                Return New ObjectResult(Of List(Of String)) With {.FailMessage = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.FailedToSendMessageAsPreviousMessageStillInProgressText}
            End If

            ' Early returns inside this Try still pass through the Finally, so the semaphore is
            ' always released once it has been taken.
            Try
                If _TcpConnection Is Nothing Then
                    Return New ObjectResult(Of List(Of String)) With {.FailMessage = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.TcpConnectionNotConnectedText}
                End If
                If _TcpConnection.Status <> TCPConnection.StatusEnum.Connected Then
                    Return New ObjectResult(Of List(Of String)) With {.FailMessage = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.TcpConnectionNotActiveText}
                End If

                Dim response As String = Nothing

                ' Discards stale texts so the reply read below arrived after this send.
                While _ResponseQueue.TryDequeue(response)
                End While

                response = Nothing

                Await _TcpConnection.SendMessageAsync(message, True, Nothing)

                ' Polls every 100 ms for up to 5 seconds, and the first queued text is taken as
                ' the reply.
                Dim timeout As Date = Date.UtcNow.AddSeconds(5)

                While Date.UtcNow <= timeout
                    If _ResponseQueue.TryDequeue(response) Then Exit While
                    Await Task.Delay(100)
                End While

                ' In VB a Nothing string compares equal to "", so this is true only for a
                ' non-empty reply.
                If response > "" Then
                    ' split the list into items
                    Dim result As New List(Of String)
                    ' Splits on ">" and keeps the text after the first "<" of each piece. For
                    ' example, "<A:1><B:2>" gives "A:1", "B:2" and a trailing "". A piece with no
                    ' "<" gives IndexOf -1 + 1 = 0, so it is kept whole.
                    For Each item In response.Split(">")
                        response = item.Substring(item.IndexOf("<", StringComparison.InvariantCultureIgnoreCase) + 1)
                        result.Add(response)
                    Next
                    Return New ObjectResult(Of List(Of String)) With {.Result = result}
                Else
                    ' On timeout the result carries no list; callers test Result for items before
                    ' using it.
                    Return New ObjectResult(Of List(Of String))
                End If
            Catch ex As Exception
                Dim failMessage As String = ReportError("sending a message to the Wheatstone console", ex, True, False)
                Return New ObjectResult(Of List(Of String))(ex) With {.FailMessage = failMessage}
            Finally
                _SendInProgressSemaphore.Release()
                ExitMethod()
            End Try
        End Function

        ''' <summary>
        ''' Sends a message to the TCPConnection
        ''' </summary>
        ''' <param name="message"></param>
        ''' <returns>True for success, False if an error</returns>
        Private Async Function SendMessageIgnoreResponseAsync(message As String) As Task(Of BooleanResult)
            ' Same gating as SendMessageAndReadResponseAsync, but it leaves the response queue
            ' alone, so lamp messages sent this way do not wait for a reply.
            EnterMethod(message)

            ' ensure we don't have 2 sends running at once
            If Not Await _SendInProgressSemaphore.WaitAsync(5000) Then
                ' Returns before the Try so the Finally does not release a semaphore this call
                ' never acquired.
                ExitMethod("Failed to get semaphore")
                Return New BooleanResult() With {.FailMessage = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.FailedToSendMessageAsPreviousMessageStillInProgressText}
            End If

            Try

                If _TcpConnection Is Nothing Then
                    Return New BooleanResult() With {.FailMessage = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.TcpConnectionNotConnectedText}
                End If
                If _TcpConnection.Status <> TCPConnection.StatusEnum.Connected Then
                    Return New BooleanResult() With {.FailMessage = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.TcpConnectionNotActiveText}
                End If
                ' The connection's own send result becomes the BooleanResult value.
                Return New BooleanResult(Await _TcpConnection.SendMessageAsync(message, True, Nothing))

            Catch ex As Exception
                Dim failMessage As String = ReportError("sending a message to the Wheatstone console", ex, True, False)
                Return New BooleanResult(ex) With {.FailMessage = failMessage}
            Finally
                _SendInProgressSemaphore.Release()
                ExitMethod()
            End Try
        End Function

#End Region

#Region "IngestMixerInterface"
        Public Overrides Async Function StartConnectionAsync(isReconnecting As Boolean) As Task(Of BooleanResult)
            EnterMethod()

            ' Waits with no timeout; the Finally releases it on every path, including the early
            ' returns.
            Await _Connecting.WaitAsync()

            Try
                ' The map is emptied first, so a failed start leaves no channels mapped.
                _MyriadChannelsByPlayer.Clear()

                Dim connectionDetails As WheatstoneConnectionSettings = Nothing

                Try
                    ' Host and port come from the serialised copy, while the channel mapping below
                    ' reads _ConnectionSettings directly.
                    connectionDetails = JsonConvert.DeserializeObject(ConnectionSettings, GetType(WheatstoneConnectionSettings))
                Catch ex As Exception
                    Dim failMessage As String = ReportError("getting the connection settings for the Wheatstone console", ex, True, False)
                    Return New BooleanResult(failMessage, ex)
                End Try

                If connectionDetails Is Nothing Then
                    ExitMethod("No settings found")
                    Return New BooleanResult() With {.FailMessage = MyriadDatabaseCore6.My.Resources.DatabaseResources.NoConnectionSettingsFoundText}
                End If

                MicLiveActive = False

                ' convert the connection lines into myriad channel details
                Dim numberPlayers As Integer = _MediaEngine.MediaPlayers.NumberPlayers
                ' Players are numbered from 1; each player that has a ChannelStates slot gets the
                ' first SLIO channel entry with its PlayerNumber. For example, player 3 maps to
                ' channel index 2 using ChannelStates(2). Keys cannot repeat because each i is
                ' visited once.
                For i = 1 To numberPlayers
                    If i <= ChannelStates.Count Then
                        Dim forceI As Integer = i
                        Dim slio As SlioChannelSettings = _ConnectionSettings.SlioChannels.Where(Function(s) s.PlayerNumber = forceI).FirstOrDefault
                        If slio IsNot Nothing Then
                            Dim channel As New WheatStoneChannel(i - 1, ChannelStates(i - 1), slio)
                            _MyriadChannelsByPlayer.Add(slio.PlayerNumber, channel)
                        End If
                    End If
                Next

                ' Incoming messages are framed on ">" with line feeds removed. Nothing is appended
                ' to outgoing text, since each sent frame already ends in ">". Detailed connection
                ' logging follows the debug mode.
                _TcpConnection = New TCPConnection(BRDebug.DebugMode >= DebugModeEnum.DebugWithDetail) With {.MessageTerminator = ">", .AppendMessageTerminatorToSentMessages = False, .StripLineFeeds = True}

                ' Not awaited; setup that needs a live link runs in the Connected handler, so the
                ' True returned below means only that the start was launched.
                _TcpConnection.StartConnectionAsync(connectionDetails.Host, connectionDetails.Port, True)

                ' Rebuilt on every start so the indicator lines use the current SLIO numbers.
                SetupButtons()

                ExitMethod()
                Return New BooleanResult(True)
            Catch ex As Exception
                Dim failMessage As String = ReportError("connecting to the Wheatstone console", ex, True, False)
                Return New BooleanResult(failMessage, ex)
            Finally
                _Connecting.Release()
            End Try
        End Function

        ''' <summary>
        ''' Await Task.CompletedTask only keeps the signature async; the real work in StopConnection
        ''' is synchronous.
        ''' </summary>
        Public Overrides Async Function StopConnectionAsync() As Task
            EnterMethod()

            Await Task.CompletedTask

            StopConnection()

            ExitMethod()
        End Function

#End Region

#Region "Set Status Line (interface to control LED on returns and dumps)"
        ''' <summary>
        ''' Sets a button's lamp SLIO to match a requested indicator state. Calls are ignored while
        ''' disconnected, for lines that are not console buttons and for unchanged states;
        ''' LedSlioNumber 0 means no lamp to drive.
        ''' </summary>
        Protected Overrides Async Sub SetStatusDisplayLine(line As OtherDeviceBase.StatusDisplayLine, newState As HardwareLineStateEnum, pulseDuration As TimeSpan)
            Try
                EnterMethod($"WheatStone line: '{line.ToString()}', newState: {newState}", DebugModeEnum.DebugWithDetail)
                If _TcpConnection Is Nothing OrElse _TcpConnection.Status <> TCPConnection.StatusEnum.Connected Then
                    ExitMethod("not connected")
                    Exit Sub
                End If
                If (line?.DeviceLine Is Nothing) Then
                    ExitMethod("no line/deviceLine")
                    Exit Sub
                End If
                Try
                    Dim wheatStoneButton As WheatstoneButton = TryCast(line.DeviceLine, WheatstoneButton)
                    If wheatStoneButton Is Nothing Then
                        ExitMethod("no matching button")
                        Exit Sub
                    End If

                    If wheatStoneButton.GetState(line.DisplayReference) = newState Then
                        Exit Sub
                    End If
                    wheatStoneButton.LedState = newState
                    If wheatStoneButton.LedSlioNumber <> 0 Then
                        ' The list holds a single id, so the loop body runs once per call.
                        Dim idsToChange As List(Of Integer) = New List(Of Integer) From {CInt(wheatStoneButton.ControlItem)}
                        For Each id In idsToChange
                            If wheatStoneButton.LedState = HardwareLineStateEnum.LedOff Then
                                Await SendMessageIgnoreResponseAsync($"<SLIO:{wheatStoneButton.LedSlioNumber}|LVL:0>")
                                Continue For
                            End If

                            If wheatStoneButton.LedState = HardwareLineStateEnum.LedOn Then
                                Await SendMessageIgnoreResponseAsync($"<SLIO:{wheatStoneButton.LedSlioNumber}|LVL:1>")
                                Continue For
                            End If

                            ' Flash is done by lighting the lamp for one second and then turning
                            ' it off, and the cached state is set to off so a later LedOff request
                            ' is skipped as unchanged.
                            If wheatStoneButton.LedState = HardwareLineStateEnum.LedFlash Then
                                ' flash once - this isn't supported by the Wheatstone console
                                Await SendMessageIgnoreResponseAsync($"<SLIO:{wheatStoneButton.LedSlioNumber}|LVL:1>")
                                Await Task.Delay(1000)
                                wheatStoneButton.LedState = HardwareLineStateEnum.LedOff
                                Await SendMessageIgnoreResponseAsync($"<SLIO:{wheatStoneButton.LedSlioNumber}|LVL:0>")
                                Continue For
                            End If

                        Next
                    End If
                Catch ex As Exception
                    ' Errors in the lamp update are reported, while the outer catch silently drops
                    ' anything else.
                    ReportError("updating the Airence display", ex, True)
                End Try

                ExitMethod()
            Catch ex As Exception
                ' no point in reporting errors here, it is just an update
            End Try
        End Sub
#End Region

    End Class

End Namespace
