' Connects the playout mixer layer to a hardware console (WebStation or Airlite model) through a
' native library. It turns the console's switch, fader and state reports into base-mixer actions
' and favourite triggers. StartConnectionAsync picks local ports from the model and the metering
' choice, then calls StartServer. StartServer opens a handle, registers AirliteCallback, asks for
' every state, then paints the favourite LEDs and track states. AirliteCallback unpacks each EVENT
' or RESPONSE payload and hands it to a Process method, which compares it with the cached
' DRAirliteChannel objects and raises DRAirliteMessage only on change. Player actions and
' favourite changes flow back as LED and track-state commands, which are sent only while the
' handle is open.
Imports System.Collections.ObjectModel
Imports System.Runtime.InteropServices
Imports GaldeLio.Common6
Imports GaldeLio.Common6.PropertyChangedBase
Imports GaldeLio.HardCoreClient6
Imports GaldeLio.Multimedia6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Hardware
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6.MediaPlayerState
Imports GaldeLio.MyriadPlayoutCore6.FavouritesModel
Imports GaldeLio.MyriadPlayoutCore6.FavouritesSet
Imports GaldeLio.MyriadPlayout6.DRAirLite.NativeMethods
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Converters

Namespace DRAirLite
    ''' <summary>
    ''' Keeps one native connection at a time in _DRAirliteHandle; Dispose and StopConnectionAsync
    ''' both release it through StopServer.
    ''' </summary>
    Public Class DRAirLiteMixer
        Inherits MixerInterface
        Implements IDisposable


#Region "Connection Settings..."
        ''' <summary>
        ''' Serialized form of the options exposed as JSON by ConnectionSettings; the
        ''' StringEnumConverter writes MixerType as its enum name rather than a number.
        ''' </summary>
        Public Class DRConnectionSettings
            <JsonConverter(GetType(StringEnumConverter))>
            Public Property MixerType As DRMixerTypeEnum = DRMixerTypeEnum.WebStation
            Public Property ReceiveMeteringEvents As Boolean

            ''' <summary>
            ''' Only the model name appears when the settings object is shown as text.
            ''' </summary>
            Public Overrides Function ToString() As String
                Return MixerType.ToString
            End Function
        End Class

#End Region

#Region "Properties..."

        ''' <summary>
        ''' The model decides the channel layout properties, the favourite-to-button mapping and the
        ''' local ports chosen in StartConnectionAsync.
        ''' </summary>
        Public Enum DRMixerTypeEnum
            WebStation
            Airlite
        End Enum

        ''' <summary>
        ''' Starts as a WebStation with metering off until ConnectionSettings is assigned.
        ''' </summary>
        Private _ConnectionSettings As New DRConnectionSettings

        ''' <summary>
        ''' The getter serializes the stored settings object. The setter parses JSON and falls back
        ''' to defaults when the result is Nothing, such as for the text "null". It then copies the
        ''' model and the metering flag into the live properties so their change notifications fire.
        ''' Malformed JSON throws inside the Try and is swallowed, so the earlier settings and
        ''' properties stay as they were.
        ''' </summary>
        Public Overrides Property ConnectionSettings As String
            Get
                Return JsonConvert.SerializeObject(_ConnectionSettings)
            End Get
            Set
                Try
                    Dim settings = JsonConvert.DeserializeObject(Of DRConnectionSettings)(Value)
                    If settings Is Nothing Then
                        settings = New DRConnectionSettings
                    End If
                    _ConnectionSettings = settings
                    DRMixerType = _ConnectionSettings.MixerType
                    ReceiveMeteringEvents = _ConnectionSettings.ReceiveMeteringEvents
                Catch ex As Exception

                End Try
            End Set
        End Property

        Private _DRMixerType As DRMixerTypeEnum = DRMixerTypeEnum.WebStation

        Public Property DRMixerType As DRMixerTypeEnum
            Get
                Return _DRMixerType
            End Get
            Set(value As DRMixerTypeEnum)
                ' The channel counts and ranges are computed from this value on each read, so all
                ' of them are re-announced whenever the model changes.
                If Not _DRMixerType.Equals(value) Then
                    _DRMixerType = value
                    NotifyPropertyChanged()
                    NotifyPropertyChanged("NumberChannels")
                    NotifyPropertyChanged("FirstMicChannel")
                    NotifyPropertyChanged("NumberMicChannels")
                    NotifyPropertyChanged("FirstMyriadChannel")
                    NotifyPropertyChanged("NumberMyriadChannels")
                End If
            End Set
        End Property

        Private _ReceiveMeteringEvents As Boolean

        Public Property ReceiveMeteringEvents As Boolean
            Get
                Return _ReceiveMeteringEvents
            End Get
            Set(value As Boolean)
                If Not _ReceiveMeteringEvents.Equals(value) Then
                    _ReceiveMeteringEvents = value
                    NotifyPropertyChanged()
                End If
            End Set
        End Property

        Private _UseChannelButtonsAsTrigger As Boolean = False

        ''' <summary>
        ''' This and the next two flags are fixed answers to the base mixer's behaviour questions;
        ''' nothing in this class changes them.
        ''' </summary>
        Protected Overrides ReadOnly Property UseChannelButtonsAsTrigger As Boolean
            Get
                Return _UseChannelButtonsAsTrigger
            End Get
        End Property

        Private _AlwaysUseFaderStateAsTrigger As Boolean = False

        Protected Overrides ReadOnly Property AlwaysUseFaderStateAsTrigger As Boolean
            Get
                Return _AlwaysUseFaderStateAsTrigger
            End Get
        End Property

        Private _SupportsBehaviourForceUseFaderState As Boolean = True

        Protected Overrides ReadOnly Property SupportsBehaviourForceUseFaderState As Boolean
            Get
                Return _SupportsBehaviourForceUseFaderState
            End Get
        End Property

        Private _HasZeroLevelIndicator As Boolean = True

        Public Overrides ReadOnly Property HasZeroLevelIndicator As Boolean
            Get
                Return _HasZeroLevelIndicator
            End Get
        End Property

        ''' <summary>
        ''' The constructor replaces this default with the converted 0 dB level, so the zero marker
        ''' sits on the same scale the meters use.
        ''' </summary>
        Private _ZeroLevelIndicator As Double = 50

        Public Overrides Property ZeroLevelIndicator As Double
            Get
                Return _ZeroLevelIndicator
            End Get
            Set(value As Double)
                If Not _ZeroLevelIndicator.Equals(value) Then
                    _ZeroLevelIndicator = value
                    NotifyPropertyChanged()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Converts the levels reported by the D&amp;R software for the mix matrix</summary>
        ''' <param name="leftLevel">Left channel level to be adjusted, in dBfs</param>
        ''' <param name="rightLevel">Right channel level to be adjusted, in dBfs</param>
        ''' <returns>Adjusted left and right levels</returns>
        Private Function ConvertDRLevels(leftLevel As Double, rightLevel As Double) As GaldeLio.Multimedia6.LevelsStructure
            ' Converts both dB values to the structure's own level scale first, then scales left
            ' and right by the same fixed factor, so their ratio is kept. The metering callback
            ' sends program and control-room pairs through here, and the constructor uses the 0 dB
            ' result.
            Dim l As New Multimedia6.LevelsStructure
            l.SetFromDecibels(leftLevel, rightLevel)

            Return New Multimedia6.LevelsStructure(l.LeftLevel * 0.5617977528089888, l.RightLevel * 0.5617977528089888)
        End Function

        Private _FirstMicChannel As Short = 0

        Public Overrides ReadOnly Property FirstMicChannel As Short
            Get
                Return _FirstMicChannel
            End Get
        End Property

        Public Overrides ReadOnly Property MixerType As String
            Get
                Return _DRMixerType.EnumDescription
            End Get
        End Property


        ''' <summary>
        ''' Airlite has 8 channels, with mics at 0–2 and Myriad players at 3–6. WebStation has 6
        ''' channels, with mics at 0–1 and players at 2–4.
        ''' </summary>
        Public Overrides ReadOnly Property NumberChannels As Short
            Get
                Return If(_DRMixerType = DRMixerTypeEnum.Airlite, 8, 6)
            End Get
        End Property

        Public Overrides ReadOnly Property NumberMicChannels As Short
            Get
                Return If(_DRMixerType = DRMixerTypeEnum.Airlite, 3, 2)
            End Get
        End Property

        Public Overrides ReadOnly Property FirstMyriadChannel As Short
            Get
                Return If(_DRMixerType = DRMixerTypeEnum.Airlite, 3, 2)
            End Get
        End Property

        Public Overrides ReadOnly Property NumberMyriadChannels As Short
            Get
                Return If(_DRMixerType = DRMixerTypeEnum.Airlite, 4, 3)
            End Get
        End Property


        ''' <summary>
        ''' Base-class LED colour requests are not forwarded to the hardware here; button LEDs are
        ''' driven through SetCtrlLed and SetTrackState.
        ''' </summary>
        Protected Overrides Sub SendLEDColor(index As Integer, value As ChannelState.LedColorEnum)
        End Sub

        ''' <summary>
        ''' Last reported values for states that have no per-channel object. Event callbacks compare
        ''' new structures against these to decide whether to raise a message, and responses
        ''' overwrite them silently to set the starting point.
        ''' </summary>
        Private _stateNonStop As STATE_NON_STOP = New STATE_NON_STOP()
        Private _stateGPO As STATE_GPO = New STATE_GPO()
        Private _stateOnAir As STATE_ONAIR = New STATE_ONAIR()
        Private _stateSilenceDetection As STATE_SILENCE_DETECTION = New STATE_SILENCE_DETECTION()
        Private _stateCRMMute As STATE_CRM_MUTE = New STATE_CRM_MUTE()
        Private _statePhoneRing As STATE_PHONE_RING = New STATE_PHONE_RING()

        ''' <summary>
        ''' One entry per hardware module, eight in all, added in the constructor. The Process
        ''' methods index 0 to 7 directly, so a replacement list shorter than eight makes them
        ''' throw, and AirliteCallback swallows the error.
        ''' </summary>
        Private _Channels As New List(Of DRAirliteChannel)
        Public Property Channels As List(Of DRAirliteChannel)
            Get
                Return _Channels
            End Get
            Set(value As List(Of DRAirliteChannel))
                If _Channels Is Nothing OrElse Not _Channels.Equals(value) Then
                    _Channels = value
                    NotifyPropertyChanged()
                End If
            End Set
        End Property


        ''' <summary>
        ''' Sixteen flags, one per bit of the switch mask: 0–7 are favourite buttons and 8–15
        ''' control buttons. Comparing against them lets the callback see the moment a button is
        ''' pressed.
        ''' </summary>
        Private _IsButtonPressed As New ObservableCollection(Of Boolean)
        Public Property IsButtonPressed As ObservableCollection(Of Boolean)
            Get
                Return _IsButtonPressed
            End Get
            Set(value As ObservableCollection(Of Boolean))
                If _IsButtonPressed Is Nothing OrElse Not _IsButtonPressed.Equals(value) Then
                    _IsButtonPressed = value
                    NotifyPropertyChanged()
                End If
            End Set
        End Property


        ''' <summary>
        ''' This and the cue and auto-cue flags below cache console state set by AirliteCallback and
        ''' its helpers; callers compare before setting, so messages go out only on real changes.
        ''' </summary>
        Private _IsMicOn As Boolean
        Public Property IsMicOn As Boolean
            Get
                Return _IsMicOn
            End Get
            Set(value As Boolean)
                If Not _IsMicOn.Equals(value) Then
                    _IsMicOn = value
                    NotifyPropertyChanged()
                End If
            End Set
        End Property


        Private _IsAuxCued As Boolean
        Public Property IsAuxCued As Boolean
            Get
                Return _IsAuxCued
            End Get
            Set(value As Boolean)
                If Not _IsAuxCued.Equals(value) Then
                    _IsAuxCued = value
                    NotifyPropertyChanged()
                End If
            End Set
        End Property


        Private _IsNonStopCued As Boolean
        Public Property IsNonStopCued As Boolean
            Get
                Return _IsNonStopCued
            End Get
            Set(value As Boolean)
                If Not _IsNonStopCued.Equals(value) Then
                    _IsNonStopCued = value
                    NotifyPropertyChanged()
                End If
            End Set
        End Property


        Private _IsOnAirCued As Boolean
        Public Property IsOnAirCued As Boolean
            Get
                Return _IsOnAirCued
            End Get
            Set(value As Boolean)
                If Not _IsOnAirCued.Equals(value) Then
                    _IsOnAirCued = value
                    NotifyPropertyChanged()
                End If
            End Set
        End Property


        Private _AutoCueAnnouncer As Boolean
        Public Property AutoCueAnnouncer As Boolean
            Get
                Return _AutoCueAnnouncer
            End Get
            Set(value As Boolean)
                If Not _AutoCueAnnouncer.Equals(value) Then
                    _AutoCueAnnouncer = value
                    NotifyPropertyChanged()
                End If
            End Set
        End Property


        Private _AutoCueCrm As Boolean
        Public Property AutoCueCrm As Boolean
            Get
                Return _AutoCueCrm
            End Get
            Set(value As Boolean)
                If Not _AutoCueCrm.Equals(value) Then
                    _AutoCueCrm = value
                    NotifyPropertyChanged()
                End If
            End Set
        End Property

#End Region

#Region "Constructor..."

        ''' <summary>
        ''' The eight channel objects and sixteen button flags must exist before StartServer
        ''' registers the callback, because the handlers index them without checks.
        ''' </summary>
        Sub New(mediaEngine As MyriadMediaEngineCore6.MediaEngine, hardwareManager As Hardware.HardwareManager, favourites As FavouritesModel)
            MyBase.New(mediaEngine, hardwareManager)

            ' Phone ring is the only cached state given an explicit starting value; the others
            ' keep their structure defaults.
            _statePhoneRing.State = StateID.INACTIVE

            For n = 0 To 7
                Channels.Add(New DRAirliteChannel)
            Next

            For n = 0 To 15
                IsButtonPressed.Add(New Boolean())
            Next

            ' Assigning the WithEvents field is what subscribes the CurrentSetChanged and
            ' CurrentSetFavouriteChanged handlers to this model.
            Me._Favourites = favourites

            ' A 0 dB reading on both sides, converted like live metering, gives the position of
            ' the zero marker.
            Dim leveldb = ConvertDRLevels(0, 0)
            ZeroLevelIndicator = leveldb.LeftLevel

        End Sub

#End Region

        ''' <summary>
        ''' Maps a player action onto the mixer channel it feeds, as FirstMyriadChannel + Reference
        ''' − 1. On Airlite player 1 drives channel 3, and on WebStation channel 2. A result outside
        ''' 0..NumberChannels−1 is ignored; for example, Airlite player 6 gives channel 8. Each
        ''' handled action sets both the channel LED colour and the track state sent to the device.
        ''' </summary>
        Private Sub _MediaEngine_ActionEvent(sender As MediaEngine, player As MediaPlayerBase, e As PlayerEventArgs) Handles _MediaEngine.ActionEvent
            With player
                Dim channel = FirstMyriadChannel + .Reference - 1
                If ModGeneral.IsInRange(channel, 0, NumberChannels - 1) Then

                    ' A stop that is part of closing turns the LED off and returns here, so the
                    ' Stopping branch below runs only for stops that leave the player loaded.
                    If e.Action = PlayerEventArgs.ActionEnum.Stopping And .State.ClosingInProgress Then
                        SetLEDColor(channel, ChannelState.LedColorEnum.Off)
                        Return
                    End If

                    Select Case e.Action
                        Case PlayerEventArgs.ActionEnum.Closing
                            SetLEDColor(channel, ChannelState.LedColorEnum.Off)
                            SetTrackState(channel, TrackID.TRACK_STOPPED)

                        Case PlayerEventArgs.ActionEnum.Pausing, PlayerEventArgs.ActionEnum.Paused
                            SetLEDColor(channel, ChannelState.LedColorEnum.Paused)
                            SetTrackState(channel, TrackID.TRACK_STOPPED)


                        ' Nothing changes unless the player is still playing, and the current
                        ' section picks the LED colour. Ending, Mix and Intro all report
                        ' TRACK_ENDING. Other sections report TRACK_PLAYING only on Started, so a
                        ' Stopping action in the main body updates the LED but keeps the previous
                        ' track state.
                        Case PlayerEventArgs.ActionEnum.Started, PlayerEventArgs.ActionEnum.Stopping
                            If .State.IsPlaying Then
                                Select Case .State.CurrentSection
                                    Case CurrentSectionEnum.None
                                        'nothing - leave state as is
                                    Case CurrentSectionEnum.Ending
                                        SetLEDColor(channel, ChannelState.LedColorEnum.Ending)
                                        SetTrackState(channel, TrackID.TRACK_ENDING)
                                    Case CurrentSectionEnum.Mix
                                        SetLEDColor(channel, ChannelState.LedColorEnum.MixOrTalkOver)
                                        SetTrackState(channel, TrackID.TRACK_ENDING)
                                    Case CurrentSectionEnum.Intro
                                        SetLEDColor(channel, ChannelState.LedColorEnum.Intro)
                                        SetTrackState(channel, TrackID.TRACK_ENDING)
                                    Case Else
                                        SetLEDColor(channel, ChannelState.LedColorEnum.Playing)
                                        If e.Action = PlayerEventArgs.ActionEnum.Started Then SetTrackState(channel, TrackID.TRACK_PLAYING)

                                End Select
                            End If

                        Case Else
                    End Select
                End If
            End With
        End Sub

#Region "Favourites..."


        Private WithEvents _Favourites As FavouritesModel

        ''' <summary>
        ''' Repaints the favourite LEDs when a whole set is swapped in; StartServer also calls this
        ''' directly after connecting. With no set, every control goes dark. Row A runs from CTRL_1A
        ''' to CTRL_6A on WebStation or CTRL_8A on Airlite, and reads the favourites list from index
        ''' 0.
        ''' </summary>
        Private Sub _Favourites_CurrentSetChanged(sender As FavouritesModel, e As FavouritesModel.CurrentSetChangedEventArgs) Handles _Favourites.CurrentSetChanged
            If e.FavouriteSet Is Nothing Then
                CtrlLED(_DRAirliteHandle, CtrlID.CTRL_ALL, ColorID.LED_OFF)
            Else
                For n = CtrlID.CTRL_1A To If(_DRMixerType = DRMixerTypeEnum.WebStation, CtrlID.CTRL_6A, CtrlID.CTRL_8A)
                    ' A missing entry or an index past the end of the list throws here, and that
                    ' LED is switched off instead of ending the loop.
                    Try
                        ' only forced colour works for fav buttons
                        If e.FavouriteSet.FavouritesList(n - CtrlID.CTRL_1A).ContentStatus >= MediaItemViewModel.PrepStatusEnum.Cued Then
                            SetCtrlLed(n, ColorID.LED_GREEN_BLINK)
                        Else
                            SetCtrlLed(n, ColorID.LED_OFF)
                        End If
                    Catch ex As Exception
                        SetCtrlLed(n, ColorID.LED_OFF)
                    End Try

                Next

                For n = CtrlID.CTRL_1B To If(_DRMixerType = DRMixerTypeEnum.WebStation, CtrlID.CTRL_6B, CtrlID.CTRL_8B)
                    Try
                        ' Row B continues after row A. On WebStation CTRL_1B gives favNumber 7,
                        ' read at list index 6; on Airlite it gives favourite 9, at index 8.
                        Dim favNumber As Integer = If(_DRMixerType = DRMixerTypeEnum.WebStation, 7, 9) + n - CtrlID.CTRL_1B
                        If e.FavouriteSet.FavouritesList(favNumber - 1).HasPlayableContent Then
                            SetCtrlLed(n, ColorID.LED_GREEN_BLINK)
                        Else
                            SetCtrlLed(n, ColorID.LED_OFF)
                        End If
                    Catch ex As Exception
                        SetCtrlLed(n, ColorID.LED_OFF)
                    End Try

                Next
            End If

        End Sub

        ''' <summary>
        ''' Updates one LED when a single favourite in the current set changes: green blinking if it
        ''' now holds a media item, off if cleared. WebStation favourites 1–6 drive LEDs 0–5 and
        ''' 7–12 drive LEDs 8–13. Airlite favourites 1–8 drive 0–7 and 9–16 drive 8–15. Indexes
        ''' outside these ranges change nothing.
        ''' </summary>
        Private Sub _Favourites_CurrentSetFavouriteChanged(sender As FavouritesModel, e As FavouritesModel.CurrentSetKeyChangedEventArgs) Handles _Favourites.CurrentSetFavouriteChanged
            Select Case _DRMixerType
                Case DRMixerTypeEnum.WebStation
                    Select Case CType(e, FavouritesSet.FavouriteChangedEventArgs).Index
                        Case 1 To 6
                            Dim faderIndex = 0 + (CType(e, FavouritesSet.FavouriteChangedEventArgs).Index - 1)
                            If CType(e, FavouritesSet.FavouriteChangedEventArgs).MediaItem IsNot Nothing Then
                                SetCtrlLed(faderIndex, ColorID.LED_GREEN_BLINK)
                            Else
                                SetCtrlLed(faderIndex, ColorID.LED_OFF)
                            End If
                        Case 7 To 12
                            ' For example, WebStation favourite 7 gives 8 + (7 − 6 − 1) = LED 8,
                            ' the first control button, matching the button-to-favourite mapping
                            ' in AirliteCallback.
                            Dim faderIndex = 8 + (CType(e, FavouritesSet.FavouriteChangedEventArgs).Index - 6 - 1)
                            If CType(e, FavouritesSet.FavouriteChangedEventArgs).MediaItem IsNot Nothing Then
                                SetCtrlLed(faderIndex, ColorID.LED_GREEN_BLINK)
                            Else
                                SetCtrlLed(faderIndex, ColorID.LED_OFF)
                            End If
                    End Select

                Case DRMixerTypeEnum.Airlite
                    Select Case CType(e, FavouritesSet.FavouriteChangedEventArgs).Index
                        Case 1 To 8
                            Dim faderIndex = 0 + (CType(e, FavouritesSet.FavouriteChangedEventArgs).Index - 1)
                            If CType(e, FavouritesSet.FavouriteChangedEventArgs).MediaItem IsNot Nothing Then
                                SetCtrlLed(faderIndex, ColorID.LED_GREEN_BLINK)
                            Else
                                SetCtrlLed(faderIndex, ColorID.LED_OFF)
                            End If
                        Case 9 To 16
                            ' For example, Airlite favourite 9 gives 8 + (9 − 8 − 1) = LED 8.
                            Dim faderIndex = 8 + (CType(e, FavouritesSet.FavouriteChangedEventArgs).Index - 8 - 1)
                            If CType(e, FavouritesSet.FavouriteChangedEventArgs).MediaItem IsNot Nothing Then
                                SetCtrlLed(faderIndex, ColorID.LED_GREEN_BLINK)
                            Else
                                SetCtrlLed(faderIndex, ColorID.LED_OFF)
                            End If
                    End Select

            End Select
        End Sub

#End Region
#Region "DRAirlite Code"
        ''' <summary>
        ''' Raised from the IsConnected setter only when the value flips, before the
        ''' property-changed notification.
        ''' </summary>
        Public Event IsConnectedChanged(sender As DRAirLiteMixer, isConnected As Boolean)
        Private _IsConnected As Boolean


        Public Property IsConnected As Boolean
            Get
                Return _IsConnected
            End Get
            Set(value As Boolean)
                If Not _IsConnected.Equals(value) Then
                    _IsConnected = value
                    RaiseEvent IsConnectedChanged(Me, _IsConnected)
                    NotifyPropertyChanged()
                End If
            End Set
        End Property
        ''' <summary>
        ''' IntPtr.Zero means no connection; SetCtrlLed, SetCtrlLedBlink and SetTrackState return
        ''' False without sending while it is zero.
        ''' </summary>
        Private _DRAirliteHandle As IntPtr = IntPtr.Zero
        ''' <summary>
        ''' The delegate is held in a field for the object's lifetime so the garbage collector
        ''' cannot reclaim it while the native library still holds the function pointer registered
        ''' in StartServer.
        ''' </summary>
        Private ReadOnly _AirliteCb As AIRLITE_CB = AddressOf AirliteCallback


        ''' <summary>
        ''' Closes any earlier connection first, then opens a new one. With a non-zero handle it
        ''' registers the callback with user value 42, which AirliteCallback checks, and marks the
        ''' mixer connected. It then requests every state, clears all LEDs, repaints favourites and
        ''' reports each Myriad channel as stopped. If Open gives no handle it returns false without
        ''' throwing; exceptions are reported and returned in the result.
        ''' </summary>
        Public Function StartServer(remotehost As String, recievePort As UShort, sendPort As UShort) As BooleanResult
            StopServer()

            Try
                IsConnected = False
                _DRAirliteHandle = Open(remotehost, recievePort, sendPort)
                If Not _DRAirliteHandle = IntPtr.Zero Then
                    RegisterCallback(_DRAirliteHandle, _AirliteCb, New IntPtr(42))

                    IsConnected = True
                    ' The requests are sent after RegisterCallback, so the answers arrive as
                    ' RESPONSE callbacks that fill the caches and IsButtonPressed.
                    Request(_DRAirliteHandle, RequestID.FIRMWARE_REQ)
                    Request(_DRAirliteHandle, RequestID.CTRL_SWITCH_REQ)
                    Request(_DRAirliteHandle, RequestID.STATE_ON_REQ)
                    Request(_DRAirliteHandle, RequestID.STATE_CUE_REQ)
                    Request(_DRAirliteHandle, RequestID.STATE_FADER_REQ)
                    Request(_DRAirliteHandle, RequestID.STATE_AUTO_CUE_REQ)
                    Request(_DRAirliteHandle, RequestID.STATE_SRC_SEL_REQ)
                    Request(_DRAirliteHandle, RequestID.STATE_NON_STOP_REQ)
                    Request(_DRAirliteHandle, RequestID.STATE_MIC_ON_REQ)
                    Request(_DRAirliteHandle, RequestID.STATE_GPO_REQ)
                    Request(_DRAirliteHandle, RequestID.STATE_ON_AIR_REQ)
                    Request(_DRAirliteHandle, RequestID.STATE_SILENCE_DETECTION_REQ)
                    Request(_DRAirliteHandle, RequestID.STATE_MODULE_REQ)
                    Request(_DRAirliteHandle, RequestID.STATE_CRM_MUTE_REQ)
                    Request(_DRAirliteHandle, RequestID.STATE_TRACK_REQ)
                    Request(_DRAirliteHandle, RequestID.STATE_COMM_REQ)
                    Request(_DRAirliteHandle, RequestID.STATE_COUGH_REQ)
                    Request(_DRAirliteHandle, RequestID.STATE_VT_REQ)
                    ' Clearing everything before the favourites repaint means that only buttons
                    ' whose favourites qualify end up lit.
                    CtrlLED(_DRAirliteHandle, CtrlID.CTRL_ALL, ColorID.LED_OFF)

                    If _Favourites IsNot Nothing Then
                        _Favourites_CurrentSetChanged(_Favourites, New FavouritesModel.CurrentSetChangedEventArgs() With {.FavouriteSet = _Favourites.CurrentSet})
                    End If

                    ' Airlite sends TRACK_STOPPED to modules 3–6 and WebStation to 2–4, the same
                    ' range the player action handler maps onto.
                    For n = 1 To NumberMyriadChannels
                        Dim faderIndex = FirstMyriadChannel + n - 1
                        Me.SetTrackState(faderIndex, TrackID.TRACK_STOPPED)
                    Next

                End If

                ' True only when a handle was obtained.
                Return New BooleanResult(IsConnected)
            Catch ex As Exception
                Dim msg = ReportError($"opening a connection to the D&R Mixer", ex, True)
                Return New BooleanResult(msg, ex)
            End Try


        End Function

        ''' <summary>
        ''' Does nothing unless connected. Track state and LEDs are reset while the handle is still
        ''' valid, because SetTrackState stops sending once the handle is zero. Only then is the
        ''' callback removed and the handle closed, and any error is swallowed.
        ''' </summary>
        Public Sub StopServer()
            Try
                If IsConnected Then
                    SetTrackState(&HFF, TrackID.TRACK_STOPPED)
                    CtrlLED(_DRAirliteHandle, CtrlID.CTRL_ALL, ColorID.LED_OFF)
                    UnregisterCallback(_DRAirliteHandle)
                    Close(_DRAirliteHandle)
                    _DRAirliteHandle = IntPtr.Zero
                    IsConnected = False
                End If
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Receives every message from the native library. EVENT callbacks report changes made at
        ''' the console, and RESPONSE callbacks answer the requests sent in StartServer. Events can
        ''' fire favourites and announce changes. Responses mostly just load the cache, so the first
        ''' state query neither fires favourites nor announces the GPO, on-air, silence, CRM mute,
        ''' non-stop or phone-ring values. Each payload is copied out of cbd.Data with
        ''' Marshal.PtrToStructure, and every exception is swallowed here rather than passed back to
        ''' native code.
        ''' </summary>
        Public Sub AirliteCallback(cbd As CALLBACKDATA, user As IntPtr)



            Try
                ' Ignores any call whose user value is not the 42 (&H2A) given to
                ' RegisterCallback.
                If user.ToInt32 <> &H2A Then Return

                If cbd.Type = CallbackType.EVENT Then
                    Select Case cbd.ID


                        Case CallbackID.CTRL_SWITCH
                            ' Each of the 16 bits is one button. A change updates IsButtonPressed
                            ' and raises a message, and only a new press fires a favourite; a
                            ' release does not.
                            Dim ctrl As CTRL_SWITCH = CType(Marshal.PtrToStructure(cbd.Data, GetType(CTRL_SWITCH)), CTRL_SWITCH)
                            For n = 0 To 15
                                Dim isOn As Boolean = GetSwitchState(ctrl.States, n)
                                If isOn <> IsButtonPressed(n) Then
                                    IsButtonPressed(n) = isOn
                                    RaiseDRAirliteMessage(New DRAirliteMessage(cbd.ID, 1, CInt(IsButtonPressed(n))))
                                    If isOn Then
                                        Select Case n
                                            ' Buttons 0–7 fire favourites 1–8.
                                            Case 0 To 7
                                                ' fav buttons
                                                If _Favourites IsNot Nothing Then _Favourites.FireFavouriteByIndex(n - 0 + 1)

                                            ' Control buttons continue after the favourite row: on
                                            ' Airlite button 8 fires favourite 9 and button 15
                                            ' favourite 16, while on WebStation button 8 fires
                                            ' favourite 7.
                                            Case 8 To 15
                                                ' control buttons
                                                If _Favourites IsNot Nothing Then _Favourites.FireFavouriteByIndex(If(_DRMixerType = DRMixerTypeEnum.WebStation, 7, 9) + n - 8)
                                        End Select
                                    End If
                                End If
                            Next

                        Case CallbackID.STATE_ON
                            Dim v As STATE_ON = CType(Marshal.PtrToStructure(cbd.Data, GetType(STATE_ON)), STATE_ON)
                            ' With forceSet False, an open or close is passed to the base mixer
                            ' only when its own fader state disagrees.
                            ProcessOnState(cbd.ID, v, False)

                        Case CallbackID.STATE_CUE
                            Dim v As STATE_CUE = CType(Marshal.PtrToStructure(cbd.Data, GetType(STATE_CUE)), STATE_CUE)
                            ProcessCueState(cbd.ID, v)

                        Case CallbackID.STATE_FADER
                            Dim v As STATE_FADER = CType(Marshal.PtrToStructure(cbd.Data, GetType(STATE_FADER)), STATE_FADER)
                            ProcessFaderState(cbd.ID, v, False)

                        Case CallbackID.STATE_AUTO_CUE
                            Dim v As STATE_AUTOCUE = CType(Marshal.PtrToStructure(cbd.Data, GetType(STATE_AUTOCUE)), STATE_AUTOCUE)
                            ProcessAutoCueState(cbd.ID, v)

                        Case CallbackID.STATE_SRC_SEL
                            Dim v As STATE_SRC_SEL = CType(Marshal.PtrToStructure(cbd.Data, GetType(STATE_SRC_SEL)), STATE_SRC_SEL)
                            ProcessSourceSelection(cbd.ID, v)

                        Case CallbackID.STATE_NON_STOP

                            ' Only a transition from the cached value is announced, and then the
                            ' new value is cached. GPO, on-air, silence, CRM mute and phone ring
                            ' below follow the same pattern; GPO and on-air report outputs 1 and 2
                            ' separately.
                            Dim v As STATE_NON_STOP = CType(Marshal.PtrToStructure(cbd.Data, GetType(STATE_NON_STOP)), STATE_NON_STOP)
                            If v.State <> _stateNonStop.State Then
                                RaiseDRAirliteMessage(New DRAirliteMessage(cbd.ID, 1, CInt(v.State)))
                            End If
                            _stateNonStop = v

                        Case CallbackID.STATE_MIC_ON
                            Dim v As STATE_MIC_ON = CType(Marshal.PtrToStructure(cbd.Data, GetType(STATE_MIC_ON)), STATE_MIC_ON)
                            ' The mic flag also drives MicLiveActive on the base mixer, and both
                            ' are set only on change.
                            Dim newIsMicState = v.State = StateID.ACTIVE
                            If Not newIsMicState = IsMicOn Then
                                MicLiveActive = newIsMicState
                                IsMicOn = newIsMicState
                                RaiseDRAirliteMessage(New DRAirliteMessage(cbd.ID, 1, CInt(v.State)))
                            End If


                        Case CallbackID.STATE_GPO
                            Dim v As STATE_GPO = CType(Marshal.PtrToStructure(cbd.Data, GetType(STATE_GPO)), STATE_GPO)
                            If v.Gpo1 <> _stateGPO.Gpo1 Then
                                RaiseDRAirliteMessage(New DRAirliteMessage(cbd.ID, 1, CInt(v.Gpo1)))
                            End If
                            If v.Gpo2 <> _stateGPO.Gpo2 Then
                                RaiseDRAirliteMessage(New DRAirliteMessage(cbd.ID, 2, CInt(v.Gpo2)))
                            End If
                            _stateGPO = v

                        Case CallbackID.STATE_ON_AIR
                            Dim v As STATE_ONAIR = CType(Marshal.PtrToStructure(cbd.Data, GetType(STATE_ONAIR)), STATE_ONAIR)
                            If v.OnAir1 <> _stateOnAir.OnAir1 Then
                                RaiseDRAirliteMessage(New DRAirliteMessage(cbd.ID, 1, CInt(v.OnAir1)))
                            End If
                            If v.OnAir2 <> _stateOnAir.OnAir2 Then
                                RaiseDRAirliteMessage(New DRAirliteMessage(cbd.ID, 2, CInt(v.OnAir2)))
                            End If
                            _stateOnAir = v

                        Case CallbackID.STATE_SILENCE_DETECTION
                            Dim v As STATE_SILENCE_DETECTION = CType(Marshal.PtrToStructure(cbd.Data, GetType(STATE_SILENCE_DETECTION)), STATE_SILENCE_DETECTION)
                            If v.State <> _stateSilenceDetection.State Then
                                RaiseDRAirliteMessage(New DRAirliteMessage(cbd.ID, 1, CInt(v.State)))
                            End If
                            _stateSilenceDetection = v

                        Case CallbackID.STATE_MODULE
                            Dim v As STATE_MODULE = CType(Marshal.PtrToStructure(cbd.Data, GetType(STATE_MODULE)), STATE_MODULE)
                            ProcessModuleState(cbd.ID, v)

                        Case CallbackID.STATE_CRM_MUTE
                            Dim v As STATE_CRM_MUTE = CType(Marshal.PtrToStructure(cbd.Data, GetType(STATE_CRM_MUTE)), STATE_CRM_MUTE)
                            If v.State <> _stateCRMMute.State Then
                                RaiseDRAirliteMessage(New DRAirliteMessage(cbd.ID, 1, CInt(v.State)))
                            End If
                            _stateCRMMute = v

                        Case CallbackID.STATE_TRACK
                            Dim v As STATE_TRACK = CType(Marshal.PtrToStructure(cbd.Data, GetType(STATE_TRACK)), STATE_TRACK)
                            ProcessTrackState(cbd.ID, v)

                        Case CallbackID.STATE_COMM
                            Dim v As STATE_COMM = CType(Marshal.PtrToStructure(cbd.Data, GetType(STATE_COMM)), STATE_COMM)
                            ProcessCommState(cbd.ID, v)

                        Case CallbackID.STATE_COUGH
                            Dim v As STATE_COUGH = CType(Marshal.PtrToStructure(cbd.Data, GetType(STATE_COUGH)), STATE_COUGH)
                            ProcessCoughState(cbd.ID, v)

                        Case CallbackID.STATE_VT
                            Dim v As STATE_VT = CType(Marshal.PtrToStructure(cbd.Data, GetType(STATE_VT)), STATE_VT)
                            ProcessVtState(cbd.ID, v)

                        Case CallbackID.STATE_PHONE_RINGING
                            Dim v As STATE_PHONE_RING = CType(Marshal.PtrToStructure(cbd.Data, GetType(STATE_PHONE_RING)), STATE_PHONE_RING)
                            If v.State <> _statePhoneRing.State Then
                                RaiseDRAirliteMessage(New DRAirliteMessage(cbd.ID, 1, CInt(v.State)))
                            End If
                            _statePhoneRing = v

                        Case CallbackID.METERING
                            Dim met As METERING = CType(Marshal.PtrToStructure(cbd.Data, GetType(METERING)), METERING)

                            If met Is Nothing Then Return
                            With met

                                ' Program and control-room pairs are converted separately and
                                ' handed together to the base mixer's meters.
                                Dim levels = ConvertDRLevels(.prog_left_db, .prog_right_db)
                                Dim crmLevels = ConvertDRLevels(.crm_left_db, .crm_right_db)

                                SetMixerMeterLevels(levels, crmLevels)
                            End With

                        Case Else
                    End Select
                ElseIf cbd.Type = CallbackType.RESPONSE Then
                    Select Case cbd.ID
                        Case CallbackID.FIRMWARE
                            Dim v As FIRMWARE = CType(Marshal.PtrToStructure(cbd.Data, GetType(FIRMWARE)), FIRMWARE)
                            ' Stored as "major.minor"; for example, 2 and 5 become "2.5".
                            MixerFWVersion = $"{v.major}.{v.minor}"

                        ' Uses the same bit decoding as the event case but fires no favourites, so
                        ' the first switch snapshot only sets IsButtonPressed.
                        Case CallbackID.CTRL_SWITCH
                            Dim ctrl As CTRL_SWITCH = CType(Marshal.PtrToStructure(cbd.Data, GetType(CTRL_SWITCH)), CTRL_SWITCH)
                            For n = 0 To 15
                                Dim isOn As Boolean = GetSwitchState(ctrl.States, n)
                                If isOn <> IsButtonPressed(n) Then
                                    IsButtonPressed(n) = isOn
                                    RaiseDRAirliteMessage(New DRAirliteMessage(cbd.ID, 1, CInt(IsButtonPressed(n))))
                                End If
                            Next

                        Case CallbackID.STATE_ON
                            Dim v As STATE_ON = CType(Marshal.PtrToStructure(cbd.Data, GetType(STATE_ON)), STATE_ON)
                            ' With forceSet True, a response re-syncs the base mixer's open or
                            ' closed state for each changed channel, whatever that state currently
                            ' is.
                            ProcessOnState(cbd.ID, v, True)

                        Case CallbackID.STATE_CUE
                            Dim v As STATE_CUE = CType(Marshal.PtrToStructure(cbd.Data, GetType(STATE_CUE)), STATE_CUE)
                            ProcessCueState(cbd.ID, v)

                        Case CallbackID.STATE_FADER
                            Dim v As STATE_FADER = CType(Marshal.PtrToStructure(cbd.Data, GetType(STATE_FADER)), STATE_FADER)
                            ProcessFaderState(cbd.ID, v, True)

                        Case CallbackID.STATE_AUTO_CUE
                            Dim v As STATE_AUTOCUE = CType(Marshal.PtrToStructure(cbd.Data, GetType(STATE_AUTOCUE)), STATE_AUTOCUE)
                            ProcessAutoCueState(cbd.ID, v)

                        Case CallbackID.STATE_SRC_SEL
                            Dim v As STATE_SRC_SEL = CType(Marshal.PtrToStructure(cbd.Data, GetType(STATE_SRC_SEL)), STATE_SRC_SEL)
                            ProcessSourceSelection(cbd.ID, v)

                        Case CallbackID.STATE_NON_STOP
                            ' Responses for these simple states are stored without a message and
                            ' become the starting point for later event comparisons.
                            _stateNonStop = CType(Marshal.PtrToStructure(cbd.Data, GetType(STATE_NON_STOP)), STATE_NON_STOP)

                        Case CallbackID.STATE_MIC_ON
                            Dim v As STATE_MIC_ON = CType(Marshal.PtrToStructure(cbd.Data, GetType(STATE_MIC_ON)), STATE_MIC_ON)
                            Dim newIsMicState = v.State = StateID.ACTIVE
                            If Not newIsMicState = IsMicOn Then
                                IsMicOn = newIsMicState
                                MicLiveActive = newIsMicState
                                RaiseDRAirliteMessage(New DRAirliteMessage(cbd.ID, 1, CInt(v.State)))
                            End If

                        Case CallbackID.STATE_GPO
                            _stateGPO = CType(Marshal.PtrToStructure(cbd.Data, GetType(STATE_GPO)), STATE_GPO)

                        Case CallbackID.STATE_ON_AIR
                            _stateOnAir = CType(Marshal.PtrToStructure(cbd.Data, GetType(STATE_ONAIR)), STATE_ONAIR)

                        Case CallbackID.STATE_SILENCE_DETECTION
                            _stateSilenceDetection = CType(Marshal.PtrToStructure(cbd.Data, GetType(STATE_SILENCE_DETECTION)), STATE_SILENCE_DETECTION)

                        Case CallbackID.STATE_MODULE
                            Dim v As STATE_MODULE = CType(Marshal.PtrToStructure(cbd.Data, GetType(STATE_MODULE)), STATE_MODULE)
                            ProcessModuleState(cbd.ID, v)

                        Case CallbackID.STATE_CRM_MUTE
                            _stateCRMMute = CType(Marshal.PtrToStructure(cbd.Data, GetType(STATE_CRM_MUTE)), STATE_CRM_MUTE)

                        Case CallbackID.STATE_TRACK
                            Dim v As STATE_TRACK = CType(Marshal.PtrToStructure(cbd.Data, GetType(STATE_TRACK)), STATE_TRACK)
                            ProcessTrackState(cbd.ID, v)

                        Case CallbackID.STATE_COMM
                            Dim v As STATE_COMM = CType(Marshal.PtrToStructure(cbd.Data, GetType(STATE_COMM)), STATE_COMM)
                            ProcessCommState(cbd.ID, v)

                        Case CallbackID.STATE_COUGH
                            Dim v As STATE_COUGH = CType(Marshal.PtrToStructure(cbd.Data, GetType(STATE_COUGH)), STATE_COUGH)
                            ProcessCoughState(cbd.ID, v)

                        Case CallbackID.STATE_VT
                            Dim v As STATE_VT = CType(Marshal.PtrToStructure(cbd.Data, GetType(STATE_VT)), STATE_VT)
                            ProcessVtState(cbd.ID, v)

                        Case CallbackID.STATE_PHONE_RINGING
                            _statePhoneRing = CType(Marshal.PtrToStructure(cbd.Data, GetType(STATE_PHONE_RING)), STATE_PHONE_RING)

                        Case Else
                            'ignore others

                    End Select

                End If
            Catch ex As Exception
            End Try
        End Sub


        ''' <summary>
        ''' Message index 1 is the control-room auto-cue and 2 the announcer auto-cue. CInt of a VB
        ''' Boolean gives −1 for True and 0 for False, so the message carries −1 or 0.
        ''' </summary>
        Private Sub ProcessAutoCueState(cbdId As CallbackID, stateCue As STATE_AUTOCUE)
            Dim newIsCrmCue = stateCue.AutoCueCRM = StateID.ACTIVE
            Dim newIsAnnCue = stateCue.AutoCueAnnouncer = StateID.ACTIVE
            If newIsCrmCue <> Me.AutoCueCrm Then
                Me.AutoCueCrm = newIsCrmCue
                RaiseDRAirliteMessage(New DRAirliteMessage(cbdId, 1, CInt(Me.AutoCueCrm)))
            End If

            If newIsAnnCue <> Me.AutoCueAnnouncer Then
                Me.AutoCueAnnouncer = newIsAnnCue
                RaiseDRAirliteMessage(New DRAirliteMessage(cbdId, 2, CInt(Me.AutoCueAnnouncer)))
            End If
        End Sub

        ''' <summary>
        ''' For each of the eight modules, a change of the voice-track flag calls FaderVtOn or
        ''' FaderVtOff on the base mixer and raises a message with the module number counted from 1.
        ''' </summary>
        Private Sub ProcessVtState(cbdId As CallbackID, stateVt As STATE_VT)
            For n = 0 To 7
                Dim channelObj = Me.Channels(n)

                Dim newIsVtChannel = stateVt.Modules(n) = StateID.ACTIVE
                If newIsVtChannel <> channelObj.IsVtChannel Then

                    channelObj.IsVtChannel = newIsVtChannel
                    If newIsVtChannel Then
                        FaderVtOn(n)
                    Else
                        FaderVtOff(n)
                    End If
                    RaiseDRAirliteMessage(New DRAirliteMessage(cbdId, n + 1, CInt(channelObj.IsVtChannel)))
                End If
            Next
        End Sub

        ''' <summary>
        ''' A channel counts as open only when it is switched on and its fader is up.
        ''' ProcessFaderState uses the same rule, so whichever report completes the pair decides.
        ''' For example, with the fader already up, switching on calls FaderOpened(n, True, True)
        ''' and switching off calls FaderClosed(n, False, False). Without forceSet the call is
        ''' skipped when ChannelStates(n) already has, or lacks, the Opened flag, so the base mixer
        ''' gets no repeated open or close.
        ''' </summary>
        Private Sub ProcessOnState(cbdId As CallbackID, stateOn As STATE_ON, forceSet As Boolean)
            For n = 0 To 7
                Dim channelObj = Me.Channels(n)

                Dim newIsChannelOn = stateOn.Modules(n) = StateID.ACTIVE
                If newIsChannelOn <> channelObj.IsChannelOn Then
                    channelObj.IsChannelOn = newIsChannelOn
                    If channelObj.IsChannelOn And channelObj.IsFaderUp Then
                        If forceSet OrElse (ChannelStates(n).FaderState And ChannelState.FaderStateEnum.Opened) = 0 Then FaderOpened(n, True, True)
                    Else
                        If forceSet OrElse (ChannelStates(n).FaderState And ChannelState.FaderStateEnum.Opened) <> 0 Then FaderClosed(n, False, False)
                    End If

                    RaiseDRAirliteMessage(New DRAirliteMessage(cbdId, n + 1, CInt(channelObj.IsChannelOn)))
                End If
            Next
        End Sub

        ''' <summary>
        ''' Caches the per-module state flag and announces changes with the module number counted
        ''' from 1; nothing else here acts on it.
        ''' </summary>
        Private Sub ProcessModuleState(cbdId As CallbackID, stateModule As STATE_MODULE)
            For n = 0 To 7
                Dim channelObj = Me.Channels(n)

                Dim newModuleState = stateModule.Modules(n) = StateID.ACTIVE
                If newModuleState <> channelObj.ModuleState Then
                    channelObj.ModuleState = newModuleState
                    RaiseDRAirliteMessage(New DRAirliteMessage(cbdId, n + 1, CInt(channelObj.ModuleState)))
                End If
            Next
        End Sub

        ''' <summary>
        ''' Keeps the raw per-module track value rather than a Boolean, and announces it only when
        ''' it differs from the cache.
        ''' </summary>
        Private Sub ProcessTrackState(cbdId As CallbackID, stateTrack As STATE_TRACK)
            For n = 0 To 7
                Dim channelObj = Me.Channels(n)

                Dim newTrackState = stateTrack.Modules(n)
                If newTrackState <> channelObj.TrackState Then
                    channelObj.TrackState = newTrackState
                    RaiseDRAirliteMessage(New DRAirliteMessage(cbdId, n + 1, CInt(channelObj.TrackState)))
                End If
            Next
        End Sub

        ''' <summary>
        ''' Source selection is also kept as the raw reported value, so the message carries it
        ''' unchanged.
        ''' </summary>
        Private Sub ProcessSourceSelection(cbdId As CallbackID, stateSource As STATE_SRC_SEL)
            For n = 0 To 7
                Dim channelObj = Me.Channels(n)

                Dim value = stateSource.Modules(n)
                If value <> channelObj.SourceSelection Then
                    channelObj.SourceSelection = stateSource.Modules(n)
                    RaiseDRAirliteMessage(New DRAirliteMessage(cbdId, n + 1, CInt(channelObj.SourceSelection)))
                End If
            Next
        End Sub

        ''' <summary>
        ''' Only the first three modules are checked, which covers the mic channels of both models;
        ''' WebStation's two mics are modules 0 and 1.
        ''' </summary>
        Private Sub ProcessCoughState(cbdId As CallbackID, state As STATE_COUGH)
            For n = 0 To 2
                Dim channelObj = Me.Channels(n)

                Dim newIsCoughing = state.Modules(n) = StateID.ACTIVE
                If newIsCoughing <> channelObj.IsCoughing Then
                    channelObj.IsCoughing = newIsCoughing
                    RaiseDRAirliteMessage(New DRAirliteMessage(cbdId, n + 1, CInt(channelObj.IsCoughing)))
                End If
            Next
        End Sub

        ''' <summary>
        ''' Same three-module range as ProcessCoughState.
        ''' </summary>
        Private Sub ProcessCommState(cbdId As CallbackID, state As STATE_COMM)
            For n = 0 To 2
                Dim channelObj = Me.Channels(n)

                Dim newIsCommunicating = state.Modules(n) = StateID.ACTIVE
                If newIsCommunicating <> channelObj.IsCommunicating Then
                    channelObj.IsCommunicating = newIsCommunicating
                    RaiseDRAirliteMessage(New DRAirliteMessage(cbdId, n + 1, CInt(channelObj.IsCommunicating)))
                End If
            Next
        End Sub

        ''' <summary>
        ''' Mirrors ProcessOnState for fader movement. A fader raised on a switched-off channel only
        ''' updates the cache and raises a message.
        ''' </summary>
        Private Sub ProcessFaderState(cbdId As CallbackID, stateFader As STATE_FADER, forceSet As Boolean)
            For n = 0 To 7
                Dim channelObj = Me.Channels(n)

                Dim newIsFaderUp = stateFader.Modules(n) = StateID.ACTIVE
                If newIsFaderUp <> channelObj.IsFaderUp Then
                    channelObj.IsFaderUp = newIsFaderUp
                    If channelObj.IsChannelOn And channelObj.IsFaderUp Then
                        If forceSet OrElse (ChannelStates(n).FaderState And ChannelState.FaderStateEnum.Opened) = 0 Then FaderOpened(n, True, True)
                    Else
                        If forceSet OrElse (ChannelStates(n).FaderState And ChannelState.FaderStateEnum.Opened) <> 0 Then FaderClosed(n, False, False)
                    End If
                    RaiseDRAirliteMessage(New DRAirliteMessage(cbdId, n + 1, CInt(channelObj.IsFaderUp)))
                End If
            Next
        End Sub


        ''' <summary>
        ''' Module cue flags use message indexes 1–8, and the three bus cues that follow use 9 for
        ''' aux, 10 for non-stop and 11 for on-air.
        ''' </summary>
        Private Sub ProcessCueState(cbdId As CallbackID, stateCue As STATE_CUE)
            For n = 0 To 7
                Dim channelObj = Me.Channels(n)
                Dim newIsCueActive = stateCue.Modules(n) = StateID.ACTIVE
                If newIsCueActive <> channelObj.IsCueActive Then
                    channelObj.IsCueActive = newIsCueActive
                    RaiseDRAirliteMessage(New DRAirliteMessage(cbdId, n + 1, CInt(channelObj.IsCueActive)))
                End If
            Next

            Dim newIsAuxCued = stateCue.Aux = StateID.ACTIVE
            Dim newIsNonStopCued = stateCue.NonStop = StateID.ACTIVE
            Dim newIsOnAir = stateCue.OnAir = StateID.ACTIVE
            If newIsAuxCued <> IsAuxCued Then
                IsAuxCued = newIsAuxCued
                RaiseDRAirliteMessage(New DRAirliteMessage(cbdId, 9, CInt(IsAuxCued)))
            End If

            If newIsNonStopCued <> IsNonStopCued Then
                IsNonStopCued = newIsNonStopCued
                RaiseDRAirliteMessage(New DRAirliteMessage(cbdId, 10, CInt(IsNonStopCued)))
            End If

            If newIsOnAir <> IsOnAirCued Then
                IsOnAirCued = newIsOnAir
                RaiseDRAirliteMessage(New DRAirliteMessage(cbdId, 11, CInt(IsOnAirCued)))
            End If
        End Sub


        ''' <summary>
        ''' Tests one bit of the 16-bit switch mask; for example, states = &amp;H0105 gives True for
        ''' bits 0, 2 and 8 and False for the rest.
        ''' </summary>
        Private Function GetSwitchState(states As UShort, bit As Integer) As Boolean
            Return ((states) And (1 << bit)) <> 0
        End Function

        ''' <summary>
        ''' This and the next two senders return False while disconnected, and otherwise True only
        ''' when the native call returns 0. Integers are cast straight to the native enums, so
        ''' callers must use the library's own numbering.
        ''' </summary>
        Public Function SetCtrlLed(lednr As Integer, color As Integer) As Boolean
            If _DRAirliteHandle = IntPtr.Zero Then Return False
            Return CtrlLED(_DRAirliteHandle, CType(lednr, CtrlID), CType(color, ColorID)) = 0
        End Function

        Public Function SetCtrlLedBlink(lednr As Integer, onColor As Integer, offColor As Integer, speed As Integer) As Boolean
            If _DRAirliteHandle = IntPtr.Zero Then Return False
            Return CtrlLEDBlink(_DRAirliteHandle, CType(lednr, CtrlID), CType(onColor, ColorID), CType(offColor, ColorID), CType(speed, BlinkID)) = 0
        End Function

        Public Function SetTrackState(modulenr As Integer, state As TrackID) As Boolean
            If _DRAirliteHandle = IntPtr.Zero Then Return False
            Return TrackState(_DRAirliteHandle, CType(modulenr, ModuleID), state) = 0
        End Function

#Region "Events..."

        ''' <summary>
        ''' Carries the callback ID, an item index counted from 1 and a value for each state change
        ''' noticed above.
        ''' </summary>
        Public Event DRAirliteMessage(sender As DRAirLiteMixer, msg As DRAirliteMessage)

        Private Sub RaiseDRAirliteMessage(msg As DRAirliteMessage)
            RaiseEvent DRAirliteMessage(Me, msg)
        End Sub

        ''' <summary>
        ''' Status display lines send nothing to this mixer.
        ''' </summary>
        Protected Overrides Sub SetStatusDisplayLine(line As Hardware.OtherDeviceBase.StatusDisplayLine, newState As HardwareLineStateEnum, pulseDuration As TimeSpan)
        End Sub

#End Region


#Region "IDisposable Support"
        Private disposedValue As Boolean ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            ' Only a disposing call with an open connection calls StopServer; disposedValue makes
            ' any later call do nothing.
            If Not Me.disposedValue Then
                If disposing Then
                    If Me._IsConnected Then
                        Me.StopServer()
                    End If
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
        End Sub
#End Region


#End Region


#Region "Startup/Shutdown code"

        ''' <summary>
        ''' Finishes synchronously, since the awaited task is already complete. Each model has its
        ''' own local ports. The receive port depends on ReceiveMeteringEvents, and the send port is
        ''' the same either way. A model outside the enum returns false without connecting.
        ''' </summary>
        Public Overrides Async Function StartConnectionAsync(isReconnecting As Boolean) As Task(Of BooleanResult)
            Await Task.CompletedTask

            Select Case _DRMixerType
                Case DRMixerTypeEnum.WebStation
                    Return StartServer("127.0.0.1", If(_ReceiveMeteringEvents, 18150, 18152), 18153)

                Case DRMixerTypeEnum.Airlite
                    Return StartServer("127.0.0.1", If(_ReceiveMeteringEvents, 19548, 19550), 19551)

                Case Else
                    Return New BooleanResult(False)
            End Select

        End Function

        ''' <summary>
        ''' Also synchronous; StopServer does nothing when not connected, so calling this twice is
        ''' allowed.
        ''' </summary>
        Public Overrides Async Function StopConnectionAsync() As Task
            Await Task.CompletedTask

            StopServer()

            Return

        End Function

#End Region
    End Class

End Namespace
