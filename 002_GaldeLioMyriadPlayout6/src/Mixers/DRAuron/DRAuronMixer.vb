' Connects the playout system to a D&R Auron console over Ember+ (S101 framing on a TCP socket)
' and presents its channels through the shared mixer interface. A JSON settings string sets the
' channel layout, with microphone channels first and Myriad player channels after them, and the
' list of console identifiers. StartConnectionAsync opens the socket, reads the device tree into a
' consumer model, and binds each configured identifier to a device channel in two lists that the
' 1-based read and write methods index. Media engine player events switch Myriad channels on and
' off, and favourites events colour the console's control keys. A lost or failed connection is
' torn down by StopConnection, and a one-shot five second timer calls StartConnectionAsync again;
' a semaphore lets only one connect run at a time.
Imports GaldeLio.Common6
Imports GaldeLio.HardCoreClient6
Imports GaldeLio.Licensing6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Namespace Mixers.DRAuron
Public Class DRAuronMixer
    Inherits MixerInterface

#Region "Overridable Parameters For The Interface"
    ''' <summary>
    ''' These defaults (eight channels, mics 0 to 3, Myriad 4 to 7) apply until the
    ''' ConnectionSettings setter recomputes them from the configured identifier lists.
    ''' </summary>
    Private _NumberChannels As Short = 8
    Public Overrides ReadOnly Property NumberChannels As Short
        Get
            Return _NumberChannels
        End Get
    End Property

    Private _FirstMicChannel As Short = 0
    Public Overrides ReadOnly Property FirstMicChannel As Short
        Get
            Return _FirstMicChannel
        End Get
    End Property

    Private _NumberMicChannels As Short = 4
    Public Overrides ReadOnly Property NumberMicChannels As Short
        Get
            Return _NumberMicChannels
        End Get
    End Property

    Private _FirstMyriadChannel As Short = 4
    Public Overrides ReadOnly Property FirstMyriadChannel As Short
        Get
            Return _FirstMyriadChannel
        End Get
    End Property

    Private _NumberMyriadChannels As Short = 4
    Public Overrides ReadOnly Property NumberMyriadChannels As Short
        Get
            Return _NumberMyriadChannels
        End Get
    End Property

    Private _MixerType As String = "DHD"
    Public Overrides ReadOnly Property MixerType As String
        Get
            Return _MixerType
        End Get
    End Property

    Private _ConnectionSettings As New DRAuronConnectionSettings
    ''' <summary>
    ''' The getter serialises the live settings object, so callers such as StartConnectionAsync that
    ''' deserialise it get their own separate copy.
    ''' </summary>
    Public Overrides Property ConnectionSettings As String
        Get
            Return Newtonsoft.Json.JsonConvert.SerializeObject(_ConnectionSettings)
        End Get
        Set(value As String)
            Try
                ' Malformed JSON throws here, before any field is touched, and the empty Catch
                ' below keeps the previous settings and layout.
                Dim NewSettings As DRAuronConnectionSettings = Newtonsoft.Json.JsonConvert.DeserializeObject(Of DRAuronConnectionSettings)(value)
                If NewSettings Is Nothing Then
                    NewSettings = New DRAuronConnectionSettings
                End If
                _ConnectionSettings = NewSettings

                'changing numbers of channels
                _NumberChannels = _ConnectionSettings.MicChannelIdentifiers.Count + _ConnectionSettings.MyriadChannelIdentifiers.Count
                _FirstMicChannel = 0
                _NumberMicChannels = _ConnectionSettings.MicChannelIdentifiers.Count
                ' Reads the properties, which return the backing fields assigned just above, so
                ' this line must stay after those two assignments.
                _FirstMyriadChannel = FirstMicChannel + NumberMicChannels
                _NumberMyriadChannels = _ConnectionSettings.MyriadChannelIdentifiers.Count

                'updating channel identifiers
                _ChannelIdentifiers.Clear()
                ' Mic identifiers go in before Myriad ones, so a list position equals the mixer
                ' channel number that _MediaEngine_ActionEvent computes.
                _ChannelIdentifiers.AddRange(_ConnectionSettings.MicChannelIdentifiers)
                _ChannelIdentifiers.AddRange(_ConnectionSettings.MyriadChannelIdentifiers)

                Me.NotifyPropertyChanged(Nothing)
            Catch ex As Exception

            End Try
        End Set
    End Property
#End Region

#Region "External Actions"


    ''' <summary>
    ''' _ChannelIdentifiers holds the configured order and is rebuilt only by the settings setter.
    ''' The two Channel lists hold the device channels matched at connect time, skipping blank or
    ''' unmatched identifiers, so a list position can be lower than the configured position.
    ''' </summary>
    Private ReadOnly _ChannelIdentifiers As New List(Of MixerChannelIdentifier)
    Private ReadOnly _MicChannels As New List(Of Channel)
    Private ReadOnly _MyriadChannels As New List(Of Channel)

    ''' <summary>
    ''' playerNumber is 1-based and is checked against the channels actually found, so before any
    ''' connection every number fails with the invalid player message.
    ''' </summary>
    Public Overrides Function ReadMyriadChannelFaderPosition(playerNumber As Integer) As DoubleResult
        If Not IsInRange(playerNumber, 1, _MyriadChannels.Count) Then Return New DoubleResult() With {.FailMessage = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.InvalidPlayerNumberText}
        Try
            Return New DoubleResult(_MyriadChannels(playerNumber - 1).Fader.Value)
        Catch ex As Exception
            Dim Msg = ___BRDebug.ReportError("reading the Myriad channel fader position", ex, True, False)
            Return New DoubleResult(Msg, ex)
        End Try
    End Function

    Public Overrides Function ReadMicChannelFaderPosition(micNumber As Integer) As DoubleResult
        ' Mic numbers reuse the invalid player number text for out-of-range input.
        If Not IsInRange(micNumber, 1, _MicChannels.Count) Then Return New DoubleResult() With {.FailMessage = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.InvalidPlayerNumberText}
        Try
            Return New DoubleResult(_MicChannels(micNumber - 1).Fader.Value)
        Catch ex As Exception
            Dim Msg = ___BRDebug.ReportError("reading the Mic channel fader position", ex, True, False)
            Return New DoubleResult(Msg, ex)
        End Try
    End Function

    Public Overrides Function ReadConsoleChannelOnOff(channelIdentifier As String) As BooleanResult
        ' Returns the not-found message when there is no connection, because the null-conditional
        ' lookup yields Nothing.
        Dim Chnl As Channel = FindDeviceChannelByIdentifier(channelIdentifier)
        If Chnl Is Nothing Then Return New BooleanResult() With {.FailMessage = Localisation.My.Resources.GeneralResources.ChannelNotFoundText}
        Return New BooleanResult(Chnl.Active.Value)
    End Function

    Public Overrides Function WriteConsoleChannelOnOff(channelIdentifier As String, newState As Boolean) As BooleanResult
        Dim Chnl As Channel = FindDeviceChannelByIdentifier(channelIdentifier)
        If Chnl Is Nothing Then Return New BooleanResult() With {.FailMessage = Localisation.My.Resources.GeneralResources.ChannelNotFoundText}
        Try
            ' Writes only when the device grants Write access on the Active parameter; a read-only
            ' channel gives FalseResult with no message.
            If Chnl IsNot Nothing AndAlso Chnl.Active.Access.HasFlag(Lawo.EmberPlusSharp.Model.ParameterAccess.Write) Then
                Chnl.Active.Value = newState
                Return BooleanResult.TrueResult
            Else
                Return BooleanResult.FalseResult
            End If
        Catch ex As Exception
            Dim Msg = ___BRDebug.ReportError("turning the channel on/off", ex, True, False)
            Return New BooleanResult(Msg, ex)
        End Try
    End Function

    Public Overrides Function ReadConsoleChannelFaderPosition(channelIdentifier As String) As DoubleResult
        Dim Chnl As Channel = FindDeviceChannelByIdentifier(channelIdentifier)
        If Chnl Is Nothing Then Return New DoubleResult() With {.FailMessage = Localisation.My.Resources.GeneralResources.ChannelNotFoundText}
        ' Returns the device's current fader value with no scaling.
        Return New DoubleResult(Chnl.Fader.Value)
    End Function

    Public Overrides Function WriteConsoleChannelFaderPosition(channelIdentifier As String, newPosition As Double) As BooleanResult
        Dim Chnl As Channel = FindDeviceChannelByIdentifier(channelIdentifier)
        If Chnl Is Nothing Then Return New BooleanResult() With {.FailMessage = Localisation.My.Resources.GeneralResources.ChannelNotFoundText}
        Try
            ' Unlike the on/off writes there is no access check here; any exception from the
            ' parameter setter is reported and returned as a failed result.
            Chnl.Fader.Value = newPosition
            Return BooleanResult.TrueResult
        Catch ex As Exception
            Dim Msg = ___BRDebug.ReportError("setting the channel fader position", ex, True, False)
            Return New BooleanResult(Msg, ex)
        End Try
    End Function

    ''' <summary>
    ''' Declared WithEvents, so assigning a model in the constructor hooks the two favourites
    ''' handlers below.
    ''' </summary>
    Public WithEvents Favourites As FavouritesModel

    ''' <summary>
    ''' When Favourites change, set the button LED states
    ''' </summary>
    ''' <param name="sender">The Favourites object</param>
    Private Sub Favourites_CurrentSetChanged(sender As FavouritesModel, e As FavouritesModel.CurrentSetChangedEventArgs) Handles Favourites.CurrentSetChanged
        ' Because Not binds looser than the comparison, this continues only when the control-key
        ' collection is reachable and reports items, and a set was supplied.
        If Not _DRAuronConsumerRoot?.Root?.Auron?.Master?.Control?.Children.HasItems() = False AndAlso e.FavouriteSet IsNot Nothing Then
            ' Expects FavouritesList to hold at least 16 entries, one for each console button; an
            ' empty slot passes Nothing and clears that key.
            For FavouriteButtonNumber = 1 To 16
                Dim Item As FavouriteItemViewModel = e.FavouriteSet.FavouritesList(FavouriteButtonNumber - 1)
                SetFavouriteButtonLedState(FavouriteButtonNumber, Item?.MediaItem)
            Next
        End If
    End Sub


    Private Sub SetFavouriteButtonLedState(buttonNumber As Integer, favItem As MediaItem)
        If Not _DRAuronConsumerRoot?.Root?.Auron?.Master?.Control?.Children.HasItems() = False Then
            ' Buttons 1 to 8 map to keys a_1 to a_8 and buttons 9 to 16 to b_1 to b_8; for example
            ' button 11 gives "b_3".
            Dim Key = If(buttonNumber <= 8, "a_" & buttonNumber.ToInvariantString(), "b_" & (buttonNumber - 8).ToInvariantString())
            Dim Sel = _DRAuronConsumerRoot?.Root?.Auron?.Master?.Control?.Children.FirstOrDefault(Function(key_) key_.Identifier = Key)
            If Sel IsNot Nothing Then
                Try
                    ' A key with playable content lights red when on and dark when off. Otherwise
                    ' both colours are off, so the key stays dark whatever its state.
                    If favItem IsNot Nothing AndAlso favItem.HasPlayableContent Then
                        Sel.OnColor.Value = ControlKey.ColorEnum.Red
                        Sel.OffColor.Value = ControlKey.ColorEnum.Off
                        Sel.Mode.Value = ControlKey.BlinkModeEnum.Static
                    Else
                        Sel.OnColor.Value = ControlKey.ColorEnum.Off
                        Sel.OffColor.Value = ControlKey.ColorEnum.Off
                        Sel.Mode.Value = ControlKey.BlinkModeEnum.Static
                    End If
                Catch ex As Exception

                End Try
            End If
        End If
    End Sub

    Private Sub _Favourites_CurrentSetFavouriteChanged(sender As FavouritesModel, e As FavouritesModel.CurrentSetKeyChangedEventArgs) Handles Favourites.CurrentSetFavouriteChanged
        ' The event's Index is passed straight through as the button number, so it goes through
        ' the same a_/b_ key mapping.
        SetFavouriteButtonLedState(e.Index, e.MediaItem)
    End Sub


    Private Sub _MediaEngine_ActionEvent(sender As MediaEngine, player As MediaPlayerBase, e As MediaPlayerState.PlayerEventArgs) Handles _MediaEngine.ActionEvent
        With player
            ' Maps the player's Reference to a mixer channel; with FirstMyriadChannel 4, player 1
            ' gives index 4, the first Myriad identifier.
            Dim Idx = FirstMyriadChannel + .Reference - 1
            If IsInRange(Idx, 0, NumberChannels - 1) Then
                Select Case e.Action
                    ' Loading a player for playback switches its console channel off.
                    Case MediaPlayerState.PlayerEventArgs.ActionEnum.LoadedForPlayback
                        Try
                            Dim Chnl = FindDeviceChannelByIdentifier(_ChannelIdentifiers(Idx)?.Identifier)
                            If Chnl IsNot Nothing AndAlso Chnl.Active.Access.HasFlag(Lawo.EmberPlusSharp.Model.ParameterAccess.Write) Then
                                Chnl.Active.Value = False
                            End If
                        Catch ex As Exception

                        End Try
                    ' Switched off again before play starts, so the channel only goes on at
                    ' Playing below.
                    Case MediaPlayerState.PlayerEventArgs.ActionEnum.AboutToPlay, MediaPlayerState.PlayerEventArgs.ActionEnum.AboutToPlayFromFade
                        Try
                            Dim Chnl = FindDeviceChannelByIdentifier(_ChannelIdentifiers(Idx)?.Identifier)
                            If Chnl IsNot Nothing AndAlso Chnl.Active.Access.HasFlag(Lawo.EmberPlusSharp.Model.ParameterAccess.Write) Then
                                Chnl.Active.Value = False
                            End If
                        Catch ex As Exception

                        End Try
                    ' The channel is switched on once audio is actually playing.
                    Case MediaPlayerState.PlayerEventArgs.ActionEnum.Playing
                        Try
                            Dim Chnl = FindDeviceChannelByIdentifier(_ChannelIdentifiers(Idx)?.Identifier)
                            If Chnl IsNot Nothing AndAlso Chnl.Active.Access.HasFlag(Lawo.EmberPlusSharp.Model.ParameterAccess.Write) Then
                                Chnl.Active.Value = True
                            End If
                        Catch ex As Exception

                        End Try
                    ' An interrupted stop leaves the channel state as it is.
                    Case MediaPlayerState.PlayerEventArgs.ActionEnum.StopInterrupted
                End Select
            End If
        End With
    End Sub

#End Region

#Region "Communication With Mixer"

    Private WithEvents _EmberClient As Lawo.EmberPlusSharp.S101.S101Client
    Private _DRAuronConsumerRoot As Lawo.EmberPlusSharp.Model.Consumer(Of DRAuronDeviceRoot)
    ''' <summary>
    ''' Single-shot timer: AutoReset is False, so each failed connect or lost connection must start
    ''' it again to get another attempt five seconds later.
    ''' </summary>
    Private WithEvents _AutoReconnectTimer As New Timers.Timer With {
        .AutoReset = False,
        .Interval = 5000,
        .Enabled = False
    }
    ''' <summary>
    ''' Tears everything down first so the timer handler sees _EmberClient as Nothing and retries.
    ''' </summary>
    Private Sub _EmberClient_ConnectionLost(sender As Object, e As Lawo.IO.ConnectionLostEventArgs) Handles _EmberClient.ConnectionLost
        StopConnection()
        _AutoReconnectTimer.Start()
    End Sub


    ''' <summary>
    ''' Allows one holder, so overlapping StartConnectionAsync calls from the timer and from callers
    ''' run one after another.
    ''' </summary>
    Private ReadOnly _Connecting As New Threading.SemaphoreSlim(1)
    Private Function FindDeviceChannelByIdentifier(channelId As String) As Channel
        ' Returns Nothing when not connected or when no channel matches; with duplicate
        ' identifiers the first device channel wins.
        Return _DRAuronConsumerRoot?.Root?.Auron?.Channels?.Children?.FirstOrDefault(Function(c) c.Identifier = channelId)
    End Function
    Private Sub StopConnection()
        ' Stops any pending retry; the ConnectionLost handler restarts the timer after this call
        ' returns.
        _AutoReconnectTimer.Stop()
        If _DRAuronConsumerRoot IsNot Nothing Then
            ' The consumer is disposed before the S101 client it was built on.
            _DRAuronConsumerRoot.Dispose()
            _DRAuronConsumerRoot = Nothing
        End If
        If _EmberClient IsNot Nothing Then
            _EmberClient.Dispose()
            _EmberClient = Nothing
        End If
        ' Clears every channel's fader state, LED colour and received flag, so nothing appears
        ' open or live while disconnected.
        For ChannelNumber = 0 To Me.NumberChannels - 1
            With ChannelStates(ChannelNumber)
                Me.ProcessFaderStateChangeNotification(ChannelNumber, ChannelState.FaderStateFlags.NoState)
                .LedColor = ChannelState.LedColorEnum.Off
                .FaderStateRecieved = False
            End With
        Next
        Me.MicLiveActive = False
    End Sub

    ''' <summary>
    ''' Fixed trigger behaviour reported to the base class; none of these four fields is changed
    ''' anywhere in this class.
    ''' </summary>
    Private _UseChannelButtonsAsTrigger As Boolean = True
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

    Private _FaderOpenIsOnOff As Boolean = False
    Protected Overrides ReadOnly Property FaderOpenIsOnOff As Boolean
        Get
            Return _FaderOpenIsOnOff
        End Get
    End Property
    Protected Overrides Sub SendLEDColor(index As Integer, value As ChannelState.LedColorEnum)
    End Sub

    Public Sub New(mediaEngine As MediaEngine, hardwareManager As Hardware.HardwareManager, favourites As FavouritesModel)
        ' The base constructor receives the media engine whose ActionEvent is handled above.
        MyBase.New(mediaEngine, hardwareManager)
        Me.Favourites = favourites
    End Sub

    Protected Overrides Sub SetStatusDisplayLine(line As Hardware.OtherDeviceBase.StatusDisplayLine, newState As HardwareLineStateEnum, pulseDuration As TimeSpan)
    End Sub

#End Region

    Public Overrides Async Function WriteMyriadChannelOnOffAsync(playerNumber As Integer, newState As Boolean) As Task(Of BooleanResult)
        ' Returns the same invalid player failure as the synchronous reads, after an awaited
        ' no-op.
        If Not IsInRange(playerNumber, 1, _MyriadChannels.Count) Then
            Await Task.CompletedTask
            Return New BooleanResult(False) With {.FailMessage = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.InvalidPlayerNumberText}
        End If
        Try
            ' Same Write access rule as WriteConsoleChannelOnOff, applied to the bound Myriad
            ' channel.
            If _MyriadChannels(playerNumber - 1) IsNot Nothing AndAlso _MyriadChannels(playerNumber - 1).Active.Access.HasFlag(Lawo.EmberPlusSharp.Model.ParameterAccess.Write) Then
                _MyriadChannels(playerNumber - 1).Active.Value = newState
                Return BooleanResult.TrueResult
            Else
                Return BooleanResult.FalseResult
            End If
        Catch ex As Exception
            Dim Msg = ___BRDebug.ReportError("turning the channel on/off", ex, True, False)
            Return New BooleanResult(Msg, ex)
        End Try
    End Function

    Public Overrides Async Function WriteMyriadChannelFaderPositionAsync(playerNumber As Integer, newPosition As Double) As Task(Of BooleanResult)
        If Not IsInRange(playerNumber, 1, _MyriadChannels.Count) Then Return New BooleanResult(False) With {.FailMessage = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.InvalidPlayerNumberText}
        Try
            ' The Myriad fader write has no access check; exceptions are reported and returned.
            _MyriadChannels(playerNumber - 1).Fader.Value = newPosition
            Await Task.CompletedTask
            Return BooleanResult.TrueResult
        Catch ex As Exception
            Dim Msg = ___BRDebug.ReportError("setting the Myriad channel fader position", ex, True, False)
            Return New BooleanResult(Msg, ex)
        End Try
    End Function

    Public Overrides Async Function WriteMicChannelOnOffAsync(micNumber As Integer, newState As Boolean) As Task(Of BooleanResult)
        Await Task.CompletedTask
        ' Mic on/off follows the same 1-based range and Write access rules as the Myriad version.
        If Not IsInRange(micNumber, 1, _MicChannels.Count) Then Return New BooleanResult(False) With {.FailMessage = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.InvalidPlayerNumberText}
        Try
            If _MicChannels(micNumber - 1) IsNot Nothing AndAlso _MicChannels(micNumber - 1).Active.Access.HasFlag(Lawo.EmberPlusSharp.Model.ParameterAccess.Write) Then
                _MicChannels(micNumber - 1).Active.Value = newState
                Return BooleanResult.TrueResult
            Else
                Return BooleanResult.FalseResult
            End If
        Catch ex As Exception
            Dim Msg = ___BRDebug.ReportError("turning the channel on/off", ex, True, False)
            Return New BooleanResult(Msg, ex)
        End Try
    End Function

    Public Overrides Async Function WriteMicChannelFaderPositionAsync(micNumber As Integer, newPosition As Double) As Task(Of BooleanResult)
        If Not IsInRange(micNumber, 1, _MicChannels.Count) Then Return New BooleanResult(False) With {.FailMessage = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.InvalidPlayerNumberText}
        Try
            ' Failures while setting the mic fader are reported and returned rather than thrown.
            _MicChannels(micNumber - 1).Fader.Value = newPosition
            Await Task.CompletedTask
            Return BooleanResult.TrueResult
        Catch ex As Exception
            Dim Msg = ___BRDebug.ReportError("setting the Mic channel fader position", ex, True, False)
            Return New BooleanResult(Msg, ex)
        End Try
    End Function

    Private Async Sub _AutoReconnectTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles _AutoReconnectTimer.Elapsed
        ' Skips the retry if a connection already exists by the time the timer fires; otherwise it
        ' reconnects through DispatchService with isReconnecting True, so no progress window
        ' appears.
        If _EmberClient Is Nothing Then
            Await Common6.DispatchService.InvokeAsyncFn(Async Sub() Await Me.StartConnectionAsync(True))
        End If
    End Sub

    Public Overrides Async Function StartConnectionAsync(isReconnecting As Boolean) As Task(Of BooleanResult)

        ___BRDebug.EnterMethod2(DebugMode.JustInternalRoutines, "")
        ' Every exit, including the early Returns below, passes through the Finally that releases
        ' this semaphore.
        Await _Connecting.WaitAsync()
        Try

            'Get the connection settings (hostname and port)
            Dim ConnectionSettings As DRAuronConnectionSettings = Nothing
            Try
                ' Round-trips through the JSON property to get a private copy of the host and
                ' port.
                ConnectionSettings = Newtonsoft.Json.JsonConvert.DeserializeObject(Of DRAuronConnectionSettings)(Me.ConnectionSettings)
            Catch ex As Exception
                Dim Msg = ___BRDebug.ReportError("getting the connection settings for the D&R Auron mixer", ex, True, False)
                Return New BooleanResult(Msg, ex)
            End Try
            ' DeserializeObject can return Nothing, for example for an empty JSON value, and that
            ' case fails without starting the retry timer.
            If ConnectionSettings Is Nothing Then
                ___BRDebug.ExitMethod2(DebugMode.JustInternalRoutines, "No settings found")
                Return New BooleanResult() With {.FailMessage = MyriadDatabaseCore6.My.Resources.DatabaseResources.NoConnectionSettingsFoundText}
            End If
            Dim ProgressWindow As Common6.UI.ProgressBarWindow = Nothing

            'firing up the connection
            Dim ConnectionTimeout As TimeSpan = TimeSpan.FromSeconds(30)
            Dim ConnectingForTime As Stopwatch = Stopwatch.StartNew()
            Const IdleDelay As Integer = 1000
            Dim TcpClient As New Net.Sockets.TcpClient
            ' Retries roughly once a second until the socket connects or 30 seconds have passed
            ' since the first attempt.
            Do Until TcpClient.Connected Or ConnectingForTime.Elapsed >= ConnectionTimeout
                Try
                    'so now we can simply connect using a TCP client, passing in the ip address and port number of the mixer in question
                    Await TcpClient.ConnectAsync(ConnectionSettings.Host, ConnectionSettings.Port)
                    If TcpClient.Connected Then
                        Dim Stream As Net.Sockets.NetworkStream = TcpClient.GetStream()

                        ' The S101 client wraps the socket and reads and writes through the
                        ' stream's async methods.
                        _EmberClient = New Lawo.EmberPlusSharp.S101.S101Client(
                            TcpClient,
                            AddressOf Stream.ReadAsync,
                            AddressOf Stream.WriteAsync
                            )

                        ' Awaits the console's Ember+ tree being read into the DRAuronDeviceRoot
                        ' model; the channel lookups depend on this.
                        _DRAuronConsumerRoot = Await Lawo.EmberPlusSharp.Model.Consumer(Of DRAuronDeviceRoot).CreateAsync(_EmberClient)

                        ' Leaves at once, skipping the delay and progress update.
                        Exit Do
                    End If
                Catch Ex As Exception
                    ' A connected socket means the Ember+ setup failed, so it is torn down and
                    ' rethrown to the outer handler. A failed socket connect is swallowed and
                    ' retried on the next pass.
                    If TcpClient.Connected Then
                        StopConnection()
                        TcpClient.Dispose()
                        ProgressWindow?.Close()
                        Throw
                    End If
                End Try

                ' The progress window appears only for user-started connects; the first pass
                ' creates it and later passes update its caption.
                If Not isReconnecting Then
                    If ProgressWindow Is Nothing Then
                        ProgressWindow = New Common6.UI.ProgressBarWindow(New Common6.ProgressClass(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ConnectingToDRAuronMixer0Text, ConnectionSettings.Host))) With {
                            .WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen,
                            .Width = 500
                        }
                        ProgressWindow.Show()
                    Else
                        ProgressWindow.Progress.CurrentActionCaption = String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.TryingToConnectToDRAuronMixer0Text, ConnectionSettings.Host)
                    End If
                End If

                Await Task.Delay(IdleDelay)
                If ProgressWindow IsNot Nothing Then
                    ' Shows elapsed time as a share of the timeout; for example 12 seconds gives
                    ' 100 * 12000 / 30000 = 40.
                    ProgressWindow.Progress.CurrentActionProgress = 100 * (ConnectingForTime.ElapsedMilliseconds / ConnectionTimeout.TotalMilliseconds)
                End If

            Loop
            If ProgressWindow IsNot Nothing Then
                ProgressWindow.Close()
                ProgressWindow = Nothing
            End If

            ' No client after the loop means the 30 seconds ran out; the TimeoutException reaches
            ' the outer Catch, which starts the retry timer.
            If _EmberClient Is Nothing Then
                TcpClient.Dispose()
                Throw New TimeoutException(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ConnectionAttemptToDRAuronMixerTimedOutText)
            End If

            'assigning the mixer interface to the channels
            Me.MicLiveActive = False
            _MicChannels.Clear()
            _MyriadChannels.Clear()
            ' ChnlCtr counts every configured entry, blank ones included, so MixerChannelNumber
            ' keeps the configured position even when an entry is skipped.
            For ChnlCtr = 0 To _ConnectionSettings.MicChannelIdentifiers.Count - 1
                Dim CI As MixerChannelIdentifier = _ConnectionSettings.MicChannelIdentifiers(ChnlCtr)
                If Not String.IsNullOrWhiteSpace(CI?.Identifier) Then
                    Dim Chnl = FindDeviceChannelByIdentifier(CI.Identifier)
                    If Chnl IsNot Nothing Then
                        _MicChannels.Add(Chnl)
                        Chnl.IsMicChannel = True
                        Chnl.MixerInterface = Me
                        Chnl.MixerChannelNumber = Me.FirstMicChannel + ChnlCtr
                        Chnl.MixerChannelState = Me.ChannelStates(Chnl.MixerChannelNumber)
                        ' A fader more than 20 above its minimum (0 when no minimum is given)
                        ' counts as open; with minimum -100, a value of -75 is open. A mic is
                        ' marked Open and Live only when it is also active; otherwise it gets
                        ' NoState.
                        If Chnl.Fader.Value > (If(Chnl.Fader.Minimum, 0) + 20) AndAlso Chnl.Active.Value = True Then
                            Me.ProcessFaderStateChangeNotification(Me.FirstMicChannel + ChnlCtr, ChannelState.FaderStateFlags.Open Or ChannelState.FaderStateFlags.Live)
                            Me.MicLiveActive = True
                        Else
                            Me.ProcessFaderStateChangeNotification(Me.FirstMicChannel + ChnlCtr, ChannelState.FaderStateFlags.NoState)
                        End If
                    End If
                End If
            Next
            For ChnlCtr = 0 To _ConnectionSettings.MyriadChannelIdentifiers.Count - 1
                Dim CI As MixerChannelIdentifier = _ConnectionSettings.MyriadChannelIdentifiers(ChnlCtr)
                If Not String.IsNullOrWhiteSpace(CI?.Identifier) Then
                    Dim Chnl = FindDeviceChannelByIdentifier(CI.Identifier)
                    If Chnl IsNot Nothing Then
                        _MyriadChannels.Add(Chnl)
                        Chnl.MixerInterface = Me
                        Chnl.MixerChannelNumber = Me.FirstMyriadChannel + ChnlCtr
                        Chnl.MixerChannelState = Me.ChannelStates(Chnl.MixerChannelNumber)
                        ' Unlike mics, Myriad channels get Live and Open independently, so an
                        ' active channel with a closed fader is just Live.
                        Dim NewState As ChannelState.FaderStateFlags = ChannelState.FaderStateFlags.NoState
                        If Chnl.Active.Value = True Then
                            NewState = NewState Or ChannelState.FaderStateFlags.Live
                        End If
                        If Chnl.Fader.Value > (If(Chnl.Fader.Minimum, 0) + 20) Then
                            NewState = NewState Or ChannelState.FaderStateFlags.Open
                        End If
                        Me.ProcessFaderStateChangeNotification(Me.FirstMyriadChannel + ChnlCtr, NewState)
                    End If
                End If
            Next

            'assigning the mixer interface to the control keys
            If _DRAuronConsumerRoot?.Root?.Auron?.Master?.Control?.Children.HasItems() Then
                ' Each control key gets a reference to this mixer, like the channels above.
                For Each con_ In _DRAuronConsumerRoot?.Root?.Auron?.Master?.Control?.Children
                    con_.MixerInterface = Me
                Next
            End If

            ___BRDebug.ExitMethod("Success")
            Return New BooleanResult(True)

        Catch ex As Exception
            'we had to stop connecting, start the timer that will automatically retry
            _AutoReconnectTimer.Start()
            Dim Msg = ___BRDebug.ReportError("connecting to the D&R Auron mixer", ex, True, False)
            Return New BooleanResult(Msg, ex)
        Finally
            _Connecting.Release()
        End Try

    End Function

    ''' <summary>
    ''' Wraps the synchronous teardown; it stops the retry timer, so no reconnect follows an
    ''' explicit stop.
    ''' </summary>
    Public Overrides Async Function StopConnectionAsync() As Task
        ___BRDebug.EnterMethod()
        Await Task.CompletedTask
        StopConnection()
        ___BRDebug.ExitMethod("Success")
    End Function
End Class
End Namespace
