' Connects the playout engine's mixer interface to a hardware console driven through
' NativeMethods, turning its switches into favourite, segment-edit, quick-audio-edit and channel
' actions, and driving its button LEDs from status-line changes. StartConnectionAsync rebuilds the
' Buttons map, opens the device, processes the current fader-start states, registers the signal
' and encoder callbacks, and then sets IsConnected. Switch changes arrive in AirenceCallback and
' pass to ProcessControlSignal, which runs a button's press or release action, sometimes after a
' delay, or maps fader-start and ON switches to channel events; signals are then republished as
' DRAirenceMessage events. SetStatusDisplayLine writes LED colours only while IsConnected is true,
' so connection state gates all device output.
Imports System.Threading
Imports GaldeLio.Common6
Imports GaldeLio.HardCoreClient6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Hardware

Namespace DRAirence
Class DRAirenceMixer
    Inherits MixerInterface

#Region "IUnitSource & Co"

    Private _ApiVersion As String

    Public Property ApiVersion As String
        Get
            Return _ApiVersion
        End Get
        Set(ByVal value As String)
            ' A Nothing backing field always takes the new value and notifies, even when that
            ' value is Nothing too; after that, notification happens only when the text actually
            ' changes.
            If _ApiVersion Is Nothing OrElse Not _ApiVersion.Equals(value) Then
                _ApiVersion = value
                NotifyPropertyChanged(NameOf(ApiVersion))
            End If
        End Set
    End Property

#End Region

#Region "Box configuration"

    ''' <summary>
    ''' Keyed by each button's ControlItem, so ProcessControlSignal can find the button for an
    ''' incoming signal; it is rebuilt from empty on every SetupButtons call.
    ''' </summary>
    Private Buttons As New Dictionary(Of NativeMethods.ControlEnum, DRAirenceButton)

    ''' <summary>
    ''' Rebuilds the whole button layout: 16 favourite pads, then segment-edit toggle and previous,
    ''' then three quick-audio-edit buttons, each paired with a status line that feeds
    ''' SetStatusDisplayLine.
    ''' </summary>
    Private Sub SetupButtons()
        Try
            'remove current lines + buttons
            StatusDisplayLines.Clear()
            ' Both collections are cleared first so a reconnect does not add a second set of
            ' entries; adding a duplicate key to Buttons would throw and skip every button after
            ' it.
            Buttons.Clear()

            'Add favourite buttons and lines
            For pad = 1 To 16
                ' Interleaves favourites: pads 1-8 take odd LED numbers and pads 9-16 take even
                ' ones, so pad 1 gives 1, pad 8 gives 15, pad 9 gives 2 and pad 16 gives 16.
                Dim ledNumber As Integer
                If pad <= 8 Then
                    ledNumber = (pad * 2) - 1
                Else
                    ledNumber = (pad - 8) * 2
                End If

                ' The control is the LED number as an offset from SW_LED_1, so LED 1 is SW_LED_1
                ' and LED 2 is SW_LED_1 + 1; the favourite index stays the pad number, not the LED
                ' number.
                Dim favouriteButton As New DRAirenceButton(ledNumber + NativeMethods.ControlEnum.SW_LED_1 - 1) With {.Actions = New OtherDeviceLineActions(New FavouriteControl With {.FavouriteIndex = pad})}
                Buttons.Add(favouriteButton.ControlItem, favouriteButton)

                Dim favouriteStatus As New FavouriteStatus(FavouriteStatus.DisplayEnum.FavouriteName, pad)
                AddStatusDisplayLine(New OtherDeviceBase.StatusDisplayLine(Me, favouriteStatus, favouriteButton, HardwareLineStateEnum.Executing))
            Next

            'Add edit button and line
            Dim editButton = New DRAirenceButton(NativeMethods.ControlEnum.SW_LED_17) With {.Actions = New OtherDeviceLineActions(New SegEditorControl(SegEditorControl.ActionEnum.ToggleEdit)), .OnColor = NativeMethods.colors_t.GREEN, .OffColor = NativeMethods.colors_t.YELLOW}
            Buttons.Add(editButton.ControlItem, editButton)

            Dim editStatus As New SegEditorStatus(SegEditorStatus.DisplayEnum.SegmentTimingText)
            ' The edit and previous buttons both show segment timing text; only the edit button
            ' sets colours, so previous keeps the button's default OnColor and OffColor.
            AddStatusDisplayLine(New OtherDeviceBase.StatusDisplayLine(Me, editStatus, editButton, HardwareLineStateEnum.Disabled))

            'Add previous button
            Dim previousButton = New DRAirenceButton(NativeMethods.ControlEnum.SW_LED_18) With {.Actions = New OtherDeviceLineActions(New SegEditorControl(SegEditorControl.ActionEnum.PrevItem))}
            Buttons.Add(previousButton.ControlItem, previousButton)

            Dim previousStatus As New SegEditorStatus(SegEditorStatus.DisplayEnum.SegmentTimingText)
            AddStatusDisplayLine(New OtherDeviceBase.StatusDisplayLine(Me, previousStatus, previousButton, HardwareLineStateEnum.Disabled))

            Dim linedFadeButton = New DRAirenceButton(NativeMethods.ControlEnum.SW_LED_21) With {.Actions = New OtherDeviceLineActions(New QaeControl(QaeControl.ActionEnum.LineVolUp)), .OnColor = NativeMethods.colors_t.GREEN, .OffColor = NativeMethods.colors_t.NONE}
            Buttons.Add(linedFadeButton.ControlItem, linedFadeButton)

            ' The quick-audio-edit status lines are built with -1 as their second argument.
            Dim fadeStatus = New QaeStatus(QaeStatus.DisplayEnum.LineSlider, -1)
            AddStatusDisplayLine(New OtherDeviceBase.StatusDisplayLine(Me, fadeStatus, linedFadeButton, HardwareLineStateEnum.Disabled))

            Dim linedDecreaseButton = New DRAirenceButton(NativeMethods.ControlEnum.SW_LED_22) With {.Actions = New OtherDeviceLineActions(New QaeControl(QaeControl.ActionEnum.LineVolDown)), .OnColor = NativeMethods.colors_t.RED, .OffColor = NativeMethods.colors_t.NONE}
            Buttons.Add(linedDecreaseButton.ControlItem, linedDecreaseButton)

            Dim decreaseStatus = New QaeStatus(QaeStatus.DisplayEnum.LineDecrease, -1)
            AddStatusDisplayLine(New OtherDeviceBase.StatusDisplayLine(Me, decreaseStatus, linedDecreaseButton, HardwareLineStateEnum.Disabled))

            'Add 'cancel QAE'
            Dim cancelButton = New DRAirenceButton(NativeMethods.ControlEnum.SW_LED_24) With {.Actions = New OtherDeviceLineActions(New QaeControl(QaeControl.ActionEnum.LineCancel)), .OnColor = NativeMethods.colors_t.GREEN, .OffColor = NativeMethods.colors_t.RED}
            Buttons.Add(cancelButton.ControlItem, cancelButton)

            Dim cancelStatus = New QaeStatus(QaeStatus.DisplayEnum.LineCancel, -1)
            AddStatusDisplayLine(New OtherDeviceBase.StatusDisplayLine(Me, cancelStatus, cancelButton, HardwareLineStateEnum.Disabled))

        Catch ex As Exception
            ' Any failure ends setup early, leaving only the buttons and lines added before it;
            ' the error is reported and not rethrown, so connecting still goes ahead.
            ___BRDebug.ReportError(Global.GaldeLio.MyriadPlayout6.My.Resources.PlayoutStringResources.AddingButtonConfigurationToDrAirenceMixerText, ex, False)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' The callback delegates are stored in read-only fields so the same instances stay referenced
    ''' for the mixer's lifetime while they are registered with NativeMethods.
    ''' </summary>
    Private ReadOnly _AirenceCB As NativeMethods.CSC_CBDelegate
    Private ReadOnly _AirenceEncCB As NativeMethods.EC_CBDelegate

    Public Event IsConnectedChanged As IsConnectedChangedEventHandler
    Public Delegate Sub IsConnectedChangedEventHandler(sender As DRAirenceMixer, isConnected As Boolean)

    Private _IsConnected As Boolean

    Public Property IsConnected As Boolean
        Get
            Return _IsConnected
        End Get
        Set(value As Boolean)
            ' Raises IsConnectedChanged before the property notification, and only on an actual
            ' change, so repeated sets of the same value stay silent.
            If Not _IsConnected.Equals(value) Then
                _IsConnected = value
                RaiseEvent IsConnectedChanged(Me, _IsConnected)
                NotifyPropertyChanged(NameOf(IsConnected))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Encoder moves have no control signal, so -1 stands in that position; the direction and
    ''' absolute value are passed through unchanged.
    ''' </summary>
    Private Sub AirenceEncoderCallback(direction As Integer, abs_value As Byte, data As Object)
        RaiseDRAirenceMessage(New DRAirenceMessage(-1, direction, abs_value))
    End Sub

    ''' <summary>
    ''' Runs on the native callback; exceptions are caught here so they never propagate into the
    ''' caller of the callback, though a failure in processing also means no message is raised.
    ''' </summary>
    Private Sub AirenceCallback(controlsignal As Integer, state As Boolean, data As Object)
        Try
            ProcessControlSignal(controlsignal, state)
            ' The pressed flag is encoded as -1 when pressed and 0 when released in the message's
            ' third argument.
            RaiseDRAirenceMessage(New DRAirenceMessage(controlsignal, 0, If(state, -1, 0)))
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' How long a button with UseDelayedAction must be held before its press action fires: a press
    ''' followed by a cancelled token within 750 ms triggers nothing.
    ''' </summary>
    Private BUTTON_SAFETY_DELAY As TimeSpan = TimeSpan.FromMilliseconds(750)

    ''' <summary>
    ''' Handles one switch change in two stages: first the configured button actions, if the signal
    ''' is in Buttons; then the hard-wired channel mapping in the Select Case, which configured LED
    ''' switches leave early.
    ''' </summary>
    Private Sub ProcessControlSignal(ByVal controlSignal As NativeMethods.ControlEnum, ByVal state As Boolean)
        Dim button As DRAirenceButton = Nothing
        If Buttons.TryGetValue(controlSignal, button) Then
            ' Drops repeats that report the state already recorded, so only real press/release
            ' edges run actions.
            If state <> button.IsPressed Then
                ___BRDebug.Append($"DRAirence Change: {button.ControlItem.ToString()},pressed:{state}")
                button.IsPressed = state
                If button.Actions IsNot Nothing Then
                    Dim actions = button.Actions
                    If state Then

                        ' PressActionIsActive blocks a second press action until the release
                        ' branch clears it.
                        If actions.PressActionAssignment IsNot Nothing AndAlso Not actions.PressActionIsActive Then
                            actions.PressActionIsActive = True
                            ' The delayed path replaces any previous token source before starting
                            ' a new wait, so only the latest press can fire.
                            If actions.UseDelayedAction Then
                                actions.CancelDelayTrigger()
                                actions.DelayTriggerCts = New CancellationTokenSource()
                                Dim cancelToken = actions.DelayTriggerCts.Token
                                ' The action runs on a thread-pool task; cancellation, or any
                                ' other failure in the wait, ends the task without triggering and
                                ' without reporting.
                                Task.Run(Async Function()
                                             Try
                                                 Await Task.Delay(BUTTON_SAFETY_DELAY, cancelToken)
                                             Catch ex As TaskCanceledException
                                                 ' ignore cancelled exceptions
                                                 Return
                                             Catch ex As Exception
                                                 Return
                                             End Try
                                             ' A second token check catches a cancellation that
                                             ' lands right after the delay completes.
                                             If Not cancelToken.IsCancellationRequested Then
                                                 ___BRDebug.Append($"Delayed PressActionAssignment '{actions.PressActionAssignment.ToString()}'")
                                                 Try
                                                     TriggerItemEvent(actions.PressActionAssignment, state, $"DRAirence({button.ControlItem.ToString()})")
                                                 Catch ex As Exception
                                                     ___BRDebug.ReportError("delay triggering the PressActionAssignment event", ex, True)
                                                 End Try
                                             End If
                                         End Function, cancelToken)
                            Else

                                ___BRDebug.Append($"PressActionAssignment '{actions.PressActionAssignment.ToString()}'")
                                Try
                                    TriggerItemEvent(actions.PressActionAssignment, state, $"DRAirence({button.ControlItem.ToString()})")
                                Catch ex As Exception
                                    ___BRDebug.ReportError("triggering the PressActionAssignment event", ex, True)
                                End Try
                            End If
                        End If
                        ' Re-arms the release action on every press, so the next release can fire
                        ' it once.
                        actions.ReleaseActionIsActive = False
                    Else
                        ' Releasing cancels a pending delayed press and re-arms the press action
                        ' before the release action is considered.
                        actions.CancelDelayTrigger()
                        actions.PressActionIsActive = False
                        If actions.ReleaseActionAssignment IsNot Nothing AndAlso Not actions.ReleaseActionIsActive Then
                            actions.ReleaseActionIsActive = True
                            ___BRDebug.Append($"ReleaseActionAssignment '{actions.ReleaseActionAssignment.ToString()}'")
                            Try
                                TriggerItemEvent(actions.ReleaseActionAssignment, state, $"DRAirence({button.ControlItem.ToString()})")
                            Catch ex As Exception
                                ___BRDebug.ReportError("triggering the ReleaseActionAssignment event", ex, True)
                            End Try
                        End If
                    End If
                End If
            End If
        End If

        ' Fader and channel switches are never in Buttons, so they reach this mapping; the two LED
        ' ranges return because their buttons were handled above.
        Select Case controlSignal
            Case NativeMethods.ControlEnum.SW_LED_1 To NativeMethods.ControlEnum.SW_LED_16
                Return

            Case NativeMethods.ControlEnum.SW_LED_17 To NativeMethods.ControlEnum.SW_LED_24
                Return

            'Player 1 faders/buttons
            Case NativeMethods.ControlEnum.SW_USB1_FADERSTART
                ' Fader start maps to player 1: opening passes True, True and closing passes
                ' False, False.
                If state Then
                    FaderOpened(1, True, True)
                Else
                    FaderClosed(1, False, False)
                End If

            Case NativeMethods.ControlEnum.SW_USB1_ON
                ' ON switches address channels relative to FirstMyriadChannel, which is 1, so USB1
                ' to USB4 give channels 1 to 4.
                ChannelButtonPressed(FirstMyriadChannel, state)

            ' CUE and NONSTOP switches are matched but do nothing here; they still appear in the
            ' DRAirenceMessage raised by the callback.
            Case NativeMethods.ControlEnum.SW_USB1_CUE

            'Player 2 faders/buttons
            Case NativeMethods.ControlEnum.SW_USB2_FADERSTART
                If state Then
                    FaderOpened(2, True, True)
                Else
                    FaderClosed(2, False, False)
                End If

            Case NativeMethods.ControlEnum.SW_USB2_ON
                ChannelButtonPressed(FirstMyriadChannel + 1, state)

            Case NativeMethods.ControlEnum.SW_USB2_CUE

            ' Player 3 faders/buttons
            Case NativeMethods.ControlEnum.SW_USB3_FADERSTART
                If state Then
                    FaderOpened(3, True, True)
                Else
                    FaderClosed(3, False, False)
                End If

            Case NativeMethods.ControlEnum.SW_USB3_ON
                ChannelButtonPressed(FirstMyriadChannel + 2, state)

            Case NativeMethods.ControlEnum.SW_USB3_CUE

            ' Player 4 faders/buttons
            Case NativeMethods.ControlEnum.SW_USB4_FADERSTART
                If state Then
                    FaderOpened(4, True, True)
                Else
                    FaderClosed(4, False, False)
                End If

            Case NativeMethods.ControlEnum.SW_USB4_ON
                ChannelButtonPressed(FirstMyriadChannel + 3, state)

            Case NativeMethods.ControlEnum.SW_USB4_CUE

            Case NativeMethods.ControlEnum.SW_NONSTOP

            Case Else
        End Select
    End Sub

    Public Overrides ReadOnly Property MixerType() As String
        Get
            Return "Airence"
        End Get
    End Property

    ''' <summary>
    ''' Six channels, matching the six ChannelStates added in the constructor: four player channels
    ''' then two telco channels.
    ''' </summary>
    Public Overrides ReadOnly Property NumberChannels() As Short
        Get
            Return 6
        End Get
    End Property

    Public Overrides ReadOnly Property FirstMicChannel() As Short
        Get
            Return 0
        End Get
    End Property

    Public Overrides ReadOnly Property NumberMicChannels() As Short
        Get
            Return 0
        End Get
    End Property

    Public Overrides ReadOnly Property FirstMyriadChannel() As Short
        Get
            Return 1
        End Get
    End Property

    Public Overrides ReadOnly Property NumberMyriadChannels() As Short
        Get
            Return 4
        End Get
    End Property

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

    Private _SupportsBehaviourForceUseFaderState As Boolean = False

    Protected Overrides ReadOnly Property SupportsBehaviourForceUseFaderState() As Boolean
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

    Protected Overrides Sub SendLEDColor(index As Integer, value As ChannelState.LedColorEnum)
    End Sub

#Region "Connection"

    ''' <summary>
    ''' Clears both callbacks before closing, so no switch events arrive during or after Close; each
    ''' step has its own Try so one failure does not skip the rest.
    ''' </summary>
    Private Sub StopConnection()

        Try
            NativeMethods.ClearControlSignalChangeCB()
        Catch ex As Exception

        End Try

        Try
            NativeMethods.ClearEncoderChangeCB()
        Catch ex As Exception

        End Try

        ' Close is only called after a successful open, which is when IsConnected becomes true;
        ' resetting IsConnected raises IsConnectedChanged.
        If IsConnected = True Then
            Try
                NativeMethods.Close()
            Catch

            End Try

            IsConnected = False
        End If

    End Sub

    ''' <summary>
    ''' Sets up channel states and callback delegates, and reads the library version; the device
    ''' itself is not opened until StartConnectionAsync.
    ''' </summary>
    Public Sub New(ByVal mediaEngine As MediaEngine, hardwareManager As HardwareManager)
        MyBase.New(mediaEngine, hardwareManager)

        ChannelStates.Add(New ChannelState("Myriad 1"))
        ChannelStates.Add(New ChannelState("Myriad 2"))

        ChannelStates.Add(New ChannelState("Myriad 3"))
        ChannelStates.Add(New ChannelState("Myriad 4"))

        ChannelStates.Add(New ChannelState("Telco 1"))
        ChannelStates.Add(New ChannelState("Telco 2"))

        ' The delegates are created once here and reused by every StartConnectionAsync call.
        _AirenceCB = AddressOf AirenceCallback
        _AirenceEncCB = AddressOf AirenceEncoderCallback

        Dim nMajor, nMinor As Integer

        Dim V As String

        ' The out major and minor numbers are not kept; only the returned text goes into
        ' ApiVersion.
        V = NativeMethods.GetLibraryVersion(nMajor, nMinor)

        ApiVersion = V

    End Sub

#End Region

    Public Event DRAirenceMessage As DRAirenceMessageEventHandler
    Public Delegate Sub DRAirenceMessageEventHandler(sender As DRAirenceMixer, msg As DRAirenceMessage)

    Private Sub RaiseDRAirenceMessage(msg As DRAirenceMessage)
        RaiseEvent DRAirenceMessage(Me, msg)
    End Sub

    ''' <summary>
    ''' Awaiting a completed task means the whole body runs synchronously before the returned task
    ''' completes.
    ''' </summary>
    Public Overrides Async Function StartConnectionAsync(isReconnecting As Boolean) As Task(Of BooleanResult)
        Await Task.CompletedTask

        ' Any earlier connection is torn down first, so reconnecting does not register callbacks
        ' twice or leave the device open.
        StopConnection()
        IsConnected = False

        ' Buttons are rebuilt before opening, so the map is ready when the first callbacks arrive.
        SetupButtons()

        Try

            ' Open returns 0 on success; any other value leads to the GetLastError branch.
            If NativeMethods.Open() = 0 Then

                Dim nMajor As Integer
                Dim nMinor As Integer

                Dim V As String

                V = NativeMethods.GetFirmwareVersion(nMajor, nMinor)

                MixerFWVersion = V


                ' The four fader-start switches are read before the callbacks are registered, so a
                ' fader that is already open at connect time runs its FaderOpened logic.
                Dim controlsToCheck() As NativeMethods.ControlEnum =
                {
                    NativeMethods.ControlEnum.SW_USB1_FADERSTART,
                    NativeMethods.ControlEnum.SW_USB2_FADERSTART,
                    NativeMethods.ControlEnum.SW_USB3_FADERSTART,
                    NativeMethods.ControlEnum.SW_USB4_FADERSTART
                }

                For Each ctrl As NativeMethods.ControlEnum In controlsToCheck
                    Dim state As Boolean
                    If NativeMethods.GetControlSignal(ctrl, state) = 0 Then
                        ProcessControlSignal(ctrl, state)
                    End If

                Next

                ' Callbacks are registered only after the initial states are processed; if a read
                ' fails (non-zero), that fader is skipped and waits for its next change.
                NativeMethods.SetControlSignalChangeCB(_AirenceCB, Nothing)

                NativeMethods.SetEncoderChangeCB(_AirenceEncCB, Nothing)

                ' IsConnected must be true before the LED loop, because SetStatusDisplayLine
                ' returns immediately while disconnected.
                IsConnected = True
                For Each line In StatusDisplayLines
                    Dim button = TryCast(line.DeviceLine, DRAirenceButton)
                    If button IsNot Nothing Then
                        ' Each button's LedState is reset to -1 before its line is pushed to
                        ' Disabled with no pulse; a button linked to several lines goes through
                        ' this once per line.
                        button.LedState = CType(-1, HardwareLineStateEnum)
                        SetStatusDisplayLine(line, HardwareLineStateEnum.Disabled, TimeSpan.Zero)
                    End If
                Next
                Return New BooleanResult(True)
            Else
                ' An open failure is reported only when there is error text; otherwise the result
                ' fails with an empty FailMessage.
                Dim strError = NativeMethods.GetLastError()

                Dim strFinalError As String = ""

                If strError > "" Then
                    strFinalError = ___BRDebug.ReportError("opening the connection to the D&R Airence mixer: " & strError, Nothing, True)
                End If

                Return New BooleanResult(False) With {.FailMessage = strFinalError}
            End If

        Catch ex As Exception

            Dim strError As String

            ' Exceptions, from the native calls as well, become a failed result carrying the
            ' reported message and the exception, not a thrown error.
            strError = ___BRDebug.ReportError("opening the connection to the D&R Airence mixer", ex, True)

            Return New BooleanResult(strError, ex)
        End Try

    End Function

    Public Overrides Async Function StopConnectionAsync() As Task
        Await Task.CompletedTask

        StopConnection()
    End Function

    ''' <summary>
    ''' Translates a status line's state into LED output for its button and any related buttons;
    ''' pulseDuration is not read here.
    ''' </summary>
    Protected Overrides Sub SetStatusDisplayLine(line As OtherDeviceBase.StatusDisplayLine, newState As HardwareLineStateEnum, pulseDuration As TimeSpan)
        ___BRDebug.EnterMethod2(DebugMode.NoWrite, "")
        ' Guards run in order: disconnected, missing line or DeviceLine, then a DeviceLine that is
        ' not one of this mixer's buttons; each returns without touching the device.
        If Not IsConnected Then
            ___BRDebug.ExitMethod2(DebugMode.NoWrite, "not connected")
            Return
        End If
        If line?.DeviceLine Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.NoWrite, "no line/deviceLine")
            Return
        End If
        ___BRDebug.Append($"line '{line.ToString()}'")

        Try
            Dim button = TryCast(line.DeviceLine, DRAirenceButton)
            If button Is Nothing Then
                ___BRDebug.ExitMethod2(DebugMode.NoWrite, "no matching button")
                Return
            End If
            With button
                ' Nothing is sent when the button already reports the requested state for this
                ' line's display reference.
                If .GetState(line.DisplayReference) <> newState Then
                    .LedState = newState
                    ' Retrieve related button ID, light up related button if any and if needed.
                    Dim ids As New List(Of Integer) From {.ControlItem}
                    ' Related display buttons get the same colour as the button itself, so one
                    ' state change can light several LEDs.
                    If .RelatedDisplayButtons.Count > 0 Then
                        ids.AddRange(.RelatedDisplayButtons)
                    End If
                    For Each id In ids
                        ' Executing blinks between OnColor and OffColor, Disabled shows OffColor,
                        ' and any other state shows OnColor; for the edit button that is
                        ' green/yellow blinking, yellow, or green.
                        If .LedState = HardwareLineStateEnum.Executing Then
                            NativeMethods.SetLedBlink(id, .OnColor, .OffColor, NativeMethods.blink_speed_t.NORMAL)
                        ElseIf .LedState = HardwareLineStateEnum.Disabled Then
                            NativeMethods.SetLed(id, .OffColor)
                        Else
                            NativeMethods.SetLed(id, .OnColor)
                        End If
                    Next
                End If
            End With
        Catch ex As Exception
            ___BRDebug.ReportError("updating the Airence display", ex, True)
        End Try
        ___BRDebug.ExitMethod2(DebugMode.NoWrite, "")
    End Sub

End Class
End Namespace
