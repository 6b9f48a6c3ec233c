Imports System.Threading.Tasks
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.MediaPlayerState
Imports GaldeLio.MyriadPlayoutCore6.Hardware

Namespace GaldeLio.MyriadPlayoutCore6
    ''' <summary>
    ''' A mixing console the playout follows. Channels 0 to NumberChannels-1: the microphone channels
    ''' from FirstMicChannel and the player channels from FirstMyriadChannel (player reference 1 at
    ''' FirstMyriadChannel). The console's events come in through FaderOpened, FaderClosed,
    ''' ChannelButtonPressed, FaderLine1/2 and ProcessFaderStateChangeNotification; a fader opened
    ''' plays the player of its channel, closed pauses it (fader start). LEDs go out through
    ''' SetLEDColor and the console's SendLEDColor.
    ''' </summary>
    Partial Public MustInherit Class MixerInterface
        Inherits OtherDeviceBase
        Implements ComponentModel.INotifyPropertyChanged

        Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

        Protected Sub NotifyPropertyChanged(<Runtime.CompilerServices.CallerMemberName> Optional propertyName As String = "")
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub

        ' The console's trace lines, named by the mixer type.
        Protected Function _EnterMethod(<Runtime.CompilerServices.CallerMemberName> Optional methodName As String = "") As String
            Dim text = $"{MixerType}.{methodName}"
            Append($"> {text}")
            Return text
        End Function

        Protected Sub _ExitMethod(result As String, <Runtime.CompilerServices.CallerMemberName> Optional methodName As String = "")
            Append($"< {MixerType}.{methodName} {result}")
        End Sub

        Protected Sub _Append(text As String)
            Append($"{MixerType}: {text}")
        End Sub

        ''' <summary>What the playout knows of one console channel.</summary>
        Public Class ChannelState
            <Flags>
            Public Enum FaderStateFlags
                None = 0
                NoState = None
                Closed = None
                Open = 1
                Fader_Open = Open
                FaderAboveMinimum = 2
                SignalOn = 4
                FaderLive = 8
                Live = FaderLive
                MicOn = 16
                MIC_ON = MicOn
                MachineOn = 32
                MicLiveActive = 64
            End Enum

            Public Enum FaderStateEnum
                Closed
                Opened
            End Enum

            Public Enum LedColorEnum
                Off
                LedOff = Off
                Black = Off
                BlackLED = Off
                Red
                Green
                Yellow
                Amber
                Violet
                Blink
                WhiteBlink
                WhiteSolid
                AmberBlink
                AmberSolid
                Playing
                Paused
                MixOrTalkOver
                Intro
                Ending
            End Enum

            Public Sub New()
            End Sub

            Public Sub New(name As String)
                Me.Name = name
            End Sub

            Public Property Name As String = ""
            Public Property FaderState As FaderStateFlags
            Public Property LedColor As LedColorEnum
            Public Property FaderStateRecieved As Boolean
            Public Property IsPreFadeActive As Boolean
        End Class

        Protected WithEvents _MediaEngine As MediaEngine
        Protected ReadOnly _HardwareManager As HardwareManager

        Public Sub New(mediaEngine As MediaEngine, hardwareManager As HardwareManager)
            _MediaEngine = mediaEngine
            _HardwareManager = hardwareManager
        End Sub

        Public MustOverride ReadOnly Property NumberChannels As Short
        Public MustOverride ReadOnly Property FirstMicChannel As Short
        Public MustOverride ReadOnly Property NumberMicChannels As Short
        Public MustOverride ReadOnly Property FirstMyriadChannel As Short
        Public MustOverride ReadOnly Property NumberMyriadChannels As Short
        Public MustOverride ReadOnly Property MixerType As String
        Public MustOverride Function StartConnectionAsync(isReconnecting As Boolean) As Task(Of BooleanResult)
        Public MustOverride Function StopConnectionAsync() As Task

        ''' <summary>Sends a channel's LED colour to the console; a console whose lamps the playout doesn't drive does nothing.</summary>
        Protected Overridable Sub SendLEDColor(index As Integer, value As ChannelState.LedColorEnum)
        End Sub

        ''' <summary>A console without status lamps of its own shows nothing.</summary>
        Protected Overrides Sub SetStatusDisplayLine(line As StatusDisplayLine, newState As HardCoreClient6.HardwareLineStateEnum, pulseDuration As TimeSpan)
        End Sub

        ''' <summary>The console's address (host, host:port or serial port), from the profile's mixer settings.</summary>
        Public Overridable Property ConnectionSettings As String = ""
        Public Property Behaviour As New BehaviourSettings
        Public Property MixerSerialNumber As String = ""
        Public Property MixerUID As String = ""
        Public Property MixerFWVersion As String = ""
        ''' <summary>A microphone channel is live; its followers hear of each change (MicLiveActiveChangeEvent).</summary>
        Public Property MicLiveActive As Boolean
            Get
                Return _MicLiveActive
            End Get
            Set(value As Boolean)
                If _MicLiveActive = value Then Return
                _MicLiveActive = value
                RaiseEvent MicLiveActiveChangeEvent(Me, New MicLiveActiveChangeEventArgs(value))
            End Set
        End Property
        Private _MicLiveActive As Boolean

        ''' <summary>A channel button starts (or stops) its player.</summary>
        Protected Overridable ReadOnly Property UseChannelButtonsAsTrigger As Boolean = False
        ''' <summary>Fader open and close start and stop the player even where Behaviour doesn't ask for fader start.</summary>
        Protected Overridable ReadOnly Property AlwaysUseFaderStateAsTrigger As Boolean = True
        ''' <summary>Behaviour.ForceUseFaderStart applies to this console.</summary>
        Protected Overridable ReadOnly Property SupportsBehaviourForceUseFaderState As Boolean = False
        ''' <summary>The channel's on button alone opens the fader (its level doesn't count).</summary>
        Protected Overridable ReadOnly Property FaderOpenIsOnOff As Boolean = True
        ''' <summary>A player in preview mode follows its channel (no fader start).</summary>
        Protected Overridable ReadOnly Property UseChannelStateForPreview As Boolean = False
        Public Overridable ReadOnly Property HasZeroLevelIndicator As Boolean = False
        Public Overridable Property ZeroLevelIndicator As Double

        ''' <summary>One state per channel; Initialise makes those a console hasn't made itself.</summary>
        Public ReadOnly Property ChannelStates As New List(Of ChannelState)

        ''' <summary>Makes the channel states; called once the settings are given, before StartConnectionAsync.</summary>
        Public Overridable Sub Initialise()
            Name = MixerType
            While ChannelStates.Count < NumberChannels
                ChannelStates.Add(New ChannelState)
            End While
        End Sub

        ''' <summary>The player of a channel, or Nothing for a microphone or unused channel.</summary>
        Protected Function GetChannelPlayer(index As Integer) As MediaPlayerBase
            Dim reference = index - FirstMyriadChannel + 1
            If reference < 1 OrElse reference > NumberMyriadChannels OrElse _MediaEngine Is Nothing Then Return Nothing
            Dim player As MediaPlayerBase = Nothing
            _MediaEngine.MediaPlayers.Players.TryGetValue(reference, player)
            Return player
        End Function

        Private ReadOnly Property UsesFaderStart As Boolean
            Get
                Return AlwaysUseFaderStateAsTrigger OrElse (SupportsBehaviourForceUseFaderState AndAlso Behaviour.ForceUseFaderStart)
            End Get
        End Property

        ''' <summary>
        ''' The console opened channel index: faderAboveMinimum, its level is up; channelOn, its on
        ''' button is lit. Once the channel is live the player of the channel plays (fader start).
        ''' </summary>
        Public Sub FaderOpened(index As Integer, faderAboveMinimum As Boolean, channelOn As Boolean)
            If index < 0 OrElse index >= NumberChannels Then Return
            Dim state = ChannelStates(index)
            Dim wasLive = (state.FaderState And ChannelState.FaderStateFlags.Open) <> 0
            Dim isLive = channelOn AndAlso (FaderOpenIsOnOff OrElse faderAboveMinimum)
            state.FaderState = If(isLive, ChannelState.FaderStateFlags.Open Or ChannelState.FaderStateFlags.FaderLive, ChannelState.FaderStateFlags.None) Or
                If(faderAboveMinimum, ChannelState.FaderStateFlags.FaderAboveMinimum, ChannelState.FaderStateFlags.None) Or (state.FaderState And ChannelState.FaderStateFlags.SignalOn)
            state.FaderStateRecieved = True
            NotifyChannelFaderStateChange(index)
            If Not isLive OrElse wasLive Then Return
            UpdateMicLive()
            If Not UsesFaderStart Then Return
            Dim player = GetChannelPlayer(index)
            If player Is Nothing OrElse (UseChannelStateForPreview AndAlso player.PreviewMode) Then Return
            If (player.State.Status And (StatusEnum.eCued Or StatusEnum.ePaused)) <> 0 Then
                Dim started = player.PlayAsync(PlayerEventArgs.ActionSourceEnum.eUser)
            End If
        End Sub

        ''' <summary>
        ''' The console closed channel index (its level or on button went down): a playing player
        ''' of the channel pauses, and a preview the console asked for ends when
        ''' Behaviour.RestorePreviewOnFaderClose is set.
        ''' </summary>
        Public Sub FaderClosed(index As Integer, faderAboveMinimum As Boolean, channelOn As Boolean)
            If index < 0 OrElse index >= NumberChannels Then Return
            Dim state = ChannelStates(index)
            Dim wasLive = (state.FaderState And ChannelState.FaderStateFlags.Open) <> 0
            ' The fader's flags change; the channel's signal (SignalOn) is kept.
            state.FaderState = If(faderAboveMinimum, ChannelState.FaderStateFlags.FaderAboveMinimum, ChannelState.FaderStateFlags.None) Or (state.FaderState And ChannelState.FaderStateFlags.SignalOn)
            state.FaderStateRecieved = True
            NotifyChannelFaderStateChange(index)
            If Not wasLive Then Return
            UpdateMicLive()
            If Not UsesFaderStart Then Return
            Dim player = GetChannelPlayer(index)
            If player Is Nothing Then Return
            If player.State.Status = StatusEnum.ePlaying AndAlso Not (UseChannelStateForPreview AndAlso player.PreviewMode) Then
                Dim paused = player.PauseAsync(PlayerEventArgs.ActionSourceEnum.eUser)
            End If
            If Behaviour.RestorePreviewOnFaderClose AndAlso player.RequestPreviewMode AndAlso Not player.PreviewMode Then player.PreviewMode = True
        End Sub

        ''' <summary>
        ''' A channel's button was pressed or its on state changed: where buttons trigger, isOn True
        ''' plays a cued or paused player, False pauses a playing one (and recues it when Behaviour
        ''' says so), Nothing toggles between the two.
        ''' </summary>
        Public Sub ChannelButtonPressed(index As Integer, isOn As Boolean?)
            If Not UseChannelButtonsAsTrigger Then Return
            Dim player = GetChannelPlayer(index)
            If player Is Nothing Then Return
            If player.State.Status = StatusEnum.ePlaying AndAlso Not isOn.GetValueOrDefault(False) Then
                Dim paused = If(If(player.PreviewMode, Behaviour.RecuePreviewPlayersOnButtonPress, Behaviour.RecuePlayersOnButtonPress),
                                player.ReCueAsync(PlayerEventArgs.ActionSourceEnum.eUser), player.PauseAsync(PlayerEventArgs.ActionSourceEnum.eUser))
            ElseIf (player.State.Status And (StatusEnum.eCued Or StatusEnum.ePaused)) <> 0 AndAlso isOn.GetValueOrDefault(True) Then
                Dim started = player.PlayAsync(PlayerEventArgs.ActionSourceEnum.eUser)
            End If
        End Sub

        ''' <summary>The channel's second line (GPI) is off; kept as its SignalOn state.</summary>
        Public Sub FaderLine1(index As Integer)
            If index < 0 OrElse index >= NumberChannels Then Return
            ChannelStates(index).FaderState = ChannelStates(index).FaderState And Not ChannelState.FaderStateFlags.SignalOn
        End Sub

        ''' <summary>The channel's second line (GPI) is on.</summary>
        Public Sub FaderLine2(index As Integer)
            If index < 0 OrElse index >= NumberChannels Then Return
            ChannelStates(index).FaderState = ChannelStates(index).FaderState Or ChannelState.FaderStateFlags.SignalOn
        End Sub

        ''' <summary>The console reported the state of channel index.</summary>
        Public Sub ProcessFaderStateChangeNotification(index As Integer, newState As ChannelState.FaderStateFlags)
            If index < 0 OrElse index >= NumberChannels Then Return
            With ChannelStates(index)
                .FaderState = newState
                .FaderStateRecieved = True
            End With
            NotifyChannelFaderStateChange(index)
        End Sub

        ''' <summary>Sets a channel's LED, sending it to the console when it changes.</summary>
        Public Sub SetLEDColor(index As Integer, value As ChannelState.LedColorEnum)
            If index < 0 OrElse index >= NumberChannels Then Return
            With ChannelStates(index)
                If .LedColor = value Then Return
                .LedColor = value
            End With
            SendLEDColor(index, value)
        End Sub

        ''' <summary>A microphone channel is open.</summary>
        Private Sub UpdateMicLive()
            If NumberMicChannels <= 0 Then Return
            MicLiveActive = ChannelStates.Skip(FirstMicChannel).Take(NumberMicChannels).Any(Function(c) (c.FaderState And ChannelState.FaderStateFlags.Open) <> 0)
        End Sub
    End Class
End Namespace
