' Drives an X-keys USB keypad (XK-60, XK-80 or XK-12-JS with jog/shuttle) as a playout hardware
' device: it turns key presses into playout actions and shows playout status on the key LEDs.
' StartupASync identifies the model from the product ID, opens the interface, registers this
' object for data and error callbacks, sweeps the LEDs, and then calls SetupButtons to bind
' actions and status lines onto a 10-column by 8-row grid of XKeyButton objects. Incoming reports
' reach HandlePIEHidData, which compares each key bit with the stored IsPressed to fire press or
' release actions, and sends jog and shuttle values to the current jogable target, with a 50 ms
' timer repeating shuttle updates. Status changes come back through SetStatusDisplayLine, which
' caches each LED state and writes to the device only when it changes. _PieDevice being Nothing is
' the shared sign that no device is open.
Imports System.Threading
Imports GaldeLio.HardCoreClient6
Imports GaldeLio.MyriadPlayoutCore6
Imports PIEHid32Net

Public Class XKeysDevice
    Inherits GaldeLio.MyriadPlayoutCore6.Hardware.OtherDeviceBase
    Implements PIEDataHandler, PIEErrorHandler

#Region "Performance Metrics"

    ''' <summary>
    ''' Records Startup events and exceptions from StartupASync, each tagged with the device name
    ''' and a result string.
    ''' </summary>
    Private ReadOnly _MetricsWatcher As New Common6.Metrics.ObjectWatcher(Me)

#End Region

#Region "Old InputProcessor Start of code"

#Region "Settings"

    ''' <summary>
    ''' How long a key bound to a delayed action must stay held before its press action fires;
    ''' releasing the key sooner cancels it.
    ''' </summary>
    Private XKEYS_SAFETY_DELAY As TimeSpan = TimeSpan.FromMilliseconds(750)

#End Region

#Region "General Code"

    ''' <summary>
    ''' Copied to the device only during StartupASync, so changing it while a device is open has no
    ''' effect until the next startup.
    ''' </summary>
    Public Property SuppressDuplicateReports As Boolean = False

    ''' <summary>
    ''' Fixed at construction. DisplayOnly leaves the player second-row keys, the recorder cue-out
    ''' key and the QAE unlock key with no Actions, so HandlePIEHidData ignores presses on them;
    ''' LEDOnly is passed into their actions as a flag.
    ''' </summary>
    Private ReadOnly _DangerButtonsSafetyMode As PlayoutSettingsCore.ButtonsSafetyModeEnum

    ''' <summary>
    ''' Chosen from the product ID in StartupASync and read by SetupButtons, HandlePIEHidData and
    ''' the LED writers to pick the layout, the scan size and the bank offset. It stays None until a
    ''' supported device has started.
    ''' </summary>
    Private _PieDeviceType As PiDevicesEnum = PiDevicesEnum.None

    Public Sub New(dangerMode As PlayoutSettingsCore.ButtonsSafetyModeEnum)

#Region "Setup Buttons"

        ' Builds the full 10 x 8 grid (80 XKeyButton objects) up front, so later code can index
        ' _Buttons(column).RowButtons(row) without range checks for columns 0 to 9 and rows 0 to
        ' 7, whichever model connects.
        For columnIndex As Integer = 0 To 9
            _Buttons.Add(New ButtonsColumn(columnIndex))
        Next
        Me._DangerButtonsSafetyMode = dangerMode
#End Region


        ' One-shot timer: with AutoReset off, each tick runs once, and _ShuttleTimer_Elapsed
        ' restarts it only while the shuttle is still off centre, so it repeats about every 50 ms
        ' while the shuttle is held.
        _ShuttleTimer = New Timers.Timer() With {.Interval = 50, .AutoReset = False}
    End Sub

    ''' <summary>
    ''' Rebuilds the status display lines for the detected model. StartupASync calls it after
    ''' setting _PieDeviceType; with None, the lines are cleared and no layout is applied.
    ''' </summary>
    Friend Sub SetupButtons(clearLeds As Boolean)

        StatusDisplayLines.Clear()

        ' Not awaited, so the LED sweep runs on while the buttons are bound below.
        If clearLeds Then SweepClearLEDsAsync()

        Select Case _PieDeviceType
            Case PiDevicesEnum.XK60, PiDevicesEnum.XK80
                SetupXK60Buttons()
            Case PiDevicesEnum.XK12JS
                SetupXK12JsButtons()
        End Select
    End Sub

    ''' <summary>
    ''' Lays out the XK-60/XK-80 key map. Most functions use a key two columns wide, so each action
    ''' is copied to the key in the next column and that key is added to RelatedDisplayButtons,
    ''' which makes both LEDs light together.
    ''' </summary>
    Private Sub SetupXK60Buttons()

        'used for XK60/80

        Dim button As XKeyButton

        ' One pass per player 1 to 4, each using a two-column strip: player i starts at column (i
        ' - 1) * 2, so player 3 takes columns 4 and 5, rows 0 and 1.
        For i = 1 To 4

            Dim startingX = (i - 1) * 2
            Dim buttonNum As Integer

            buttonNum = 0
            button = _Buttons(startingX).RowButtons(buttonNum)
            With button
                ' Registers the right-hand half of the double key so SetStatusDisplayLine lights
                ' it as well.
                .RelatedDisplayButtons.Add(New Tuple(Of Integer, Integer)(startingX + 1, buttonNum))
                .Actions = New Hardware.OtherDeviceLineActions(New Hardware.PlayerControl(Hardware.PlayerControl.ActionEnum.PlayOnml, i))
                ' Shares the same actions object, so pressing either half fires the same action
                ' and shares its active flags.
                _Buttons(.ColumnIndex + 1).RowButtons(.RowIndex).Actions = .Actions
            End With
            Dim playerStatus = New Hardware.PlayerStatus(Hardware.PlayerStatus.DisplayEnum.Status, i)
            Dim playerStatusChip = New Hardware.PlayerStatus(Hardware.PlayerStatus.DisplayEnum.StatusChip, i)

            ' Two status lines feed the same key: the status chip and, with the extra argument 1,
            ' the player status on the key's second LED state.
            AddStatusDisplayLine(New StatusDisplayLine(Me, playerStatusChip, button))
            AddStatusDisplayLine(New StatusDisplayLine(Me, playerStatus, button, 1))

            ' Row 1 of each player strip is a cue-out key. It is bound only when the safety mode
            ' allows, and otherwise stays inert.
            If _DangerButtonsSafetyMode <> PlayoutSettingsCore.ButtonsSafetyModeEnum.DisplayOnly Then

                buttonNum = 1
                button = _Buttons(startingX).RowButtons(buttonNum)
                With button
                    .RelatedDisplayButtons.Add(New Tuple(Of Integer, Integer)(startingX + 1, buttonNum))
                    .Actions = New Hardware.OtherDeviceLineActions(New Hardware.PlayerControl(Hardware.PlayerControl.ActionEnum.CueoutOpenml, i), _DangerButtonsSafetyMode = PlayoutSettingsCore.ButtonsSafetyModeEnum.LEDOnly)
                    _Buttons(.ColumnIndex + 1).RowButtons(.RowIndex).Actions = .Actions
                End With
                Dim playerStatus2 = New Hardware.PlayerStatus(Hardware.PlayerStatus.DisplayEnum.NotesStatusChip, i)
                AddStatusDisplayLine(New StatusDisplayLine(Me, playerStatus2, button, 1))

            End If

        Next

        'Playback transport
        button = _Buttons(8).RowButtons(0)

        With button
            ' Column 8, rows 0 and 1, mirrored into column 9, hold the recorder keys in the same
            ' double-key pattern as the player strips.
            .Actions = New Hardware.OtherDeviceLineActions(New Hardware.RecorderControl(Hardware.RecorderControl.ActionEnum.RecPlay))
            .RelatedDisplayButtons.Add(New Tuple(Of Integer, Integer)(9, 0))
            AddStatusDisplayLine(New StatusDisplayLine(Me, New Hardware.RecorderStatus With {.Display = Hardware.RecorderStatus.DisplayEnum.StatusChip}, button))

            _Buttons(.ColumnIndex + 1).RowButtons(.RowIndex).Actions = .Actions
        End With


        If _DangerButtonsSafetyMode <> PlayoutSettingsCore.ButtonsSafetyModeEnum.DisplayOnly Then
            button = _Buttons(8).RowButtons(1)

            With button
                .Actions = New Hardware.OtherDeviceLineActions(New Hardware.RecorderControl(Hardware.RecorderControl.ActionEnum.Cueout), _DangerButtonsSafetyMode = PlayoutSettingsCore.ButtonsSafetyModeEnum.LEDOnly)
                .RelatedDisplayButtons.Add(New Tuple(Of Integer, Integer)(9, 1))
                AddStatusDisplayLine(New StatusDisplayLine(Me, New Hardware.RecorderStatus With {.Display = Hardware.RecorderStatus.DisplayEnum.Notes}, button, 1))

                _Buttons(.ColumnIndex + 1).RowButtons(.RowIndex).Actions = .Actions
            End With
        End If

        ' The log-in and log-out keys have no status line, so their LEDs are not driven by any
        ' status.
        With _Buttons(0).RowButtons(3)
            .Actions = New Hardware.OtherDeviceLineActions(New Hardware.LogControl(Hardware.LogControl.ActionEnum.LogIn))
            _Buttons(.ColumnIndex + 1).RowButtons(.RowIndex).Actions = .Actions
        End With

        With _Buttons(0).RowButtons(4)
            .Actions = New Hardware.OtherDeviceLineActions(New Hardware.LogControl(Hardware.LogControl.ActionEnum.LogOut))
            _Buttons(.ColumnIndex + 1).RowButtons(.RowIndex).Actions = .Actions
        End With

        button = _Buttons(0).RowButtons(5)

        With button
            .Actions = New Hardware.OtherDeviceLineActions(New Hardware.SegEditorControl(Hardware.SegEditorControl.ActionEnum.StartStop))
            .RelatedDisplayButtons.Add(New Tuple(Of Integer, Integer)(1, 5))
            AddStatusDisplayLine(New StatusDisplayLine(Me, New Hardware.SegEditorStatus(Hardware.SegEditorStatus.DisplayEnum.Status), button))
            _Buttons(.ColumnIndex + 1).RowButtons(.RowIndex).Actions = .Actions
        End With


        button = _Buttons(0).RowButtons(6)

        With button
            ' The Up action fills a 2 x 2 block (columns 0 to 1, rows 6 to 7): the action is
            ' copied to the other three keys, and they are listed as related, so one status change
            ' lights all four LEDs.
            .Actions = New Hardware.OtherDeviceLineActions(New Hardware.SegEditorControl(Hardware.SegEditorControl.ActionEnum.Up))
            AddStatusDisplayLine(New StatusDisplayLine(Me, New Hardware.SegEditorStatus(Hardware.SegEditorStatus.DisplayEnum.Status), button, 1))
            .RelatedDisplayButtons.Add(New Tuple(Of Integer, Integer)(1, 6))
            .RelatedDisplayButtons.Add(New Tuple(Of Integer, Integer)(0, 7))
            .RelatedDisplayButtons.Add(New Tuple(Of Integer, Integer)(1, 7))

            _Buttons(.ColumnIndex + 1).RowButtons(.RowIndex).Actions = .Actions
            _Buttons(.ColumnIndex).RowButtons(.RowIndex + 1).Actions = .Actions
            _Buttons(.ColumnIndex + 1).RowButtons(.RowIndex + 1).Actions = .Actions
        End With

        ' Favourites 1 to 20 fill a 4 x 5 block: page p, row r goes to column 2 + p and row 2 + r,
        ' with index (p - 1) * 5 + r. Page 2 row 4, for example, is column 4, row 6, favourite 9.
        Dim favouriteIndex As Integer = 0
        For favouritePage = 1 To 4
            For favouriteRow = 1 To 5
                favouriteIndex += 1
                Dim line = _Buttons(3 + favouritePage - 1).RowButtons(3 + favouriteRow - 1)
                line.Actions = New Hardware.OtherDeviceLineActions(New Hardware.FavouriteControl With {.FavouriteIndex = favouriteIndex})
                AddStatusDisplayLine(New StatusDisplayLine(Me, New Hardware.FavouriteStatus(Hardware.FavouriteStatus.DisplayEnum.StatusChip, favouriteIndex), line))
                ' The linked status line is added only when the connection setting asks for empty
                ' favourites to be shown.
                If CType(My.Application.PlayoutSettings, PlayoutSettingsCore).Connections.XKeysShowEmptyFavourites Then
                    AddStatusDisplayLine(New StatusDisplayLine(Me, New Hardware.FavouriteStatus(Hardware.FavouriteStatus.DisplayEnum.LinkedStatus, favouriteIndex), line, 1))
                End If
            Next
        Next

        button = _Buttons(8).RowButtons(3)

        With button
            ' The two dashboard keys are single keys with no mirror or related LEDs, each setting
            ' a different dashboard number.
            .Actions = New Hardware.OtherDeviceLineActions(New Hardware.DashboardControl(Hardware.DashboardControl.ActionEnum.Set, 1))
            AddStatusDisplayLine(New StatusDisplayLine(Me, New Hardware.QaeStatus(Hardware.QaeStatus.DisplayEnum.StatusOverride, -1), button))
        End With

        button = _Buttons(9).RowButtons(3)

        With button
            .Actions = New Hardware.OtherDeviceLineActions(New Hardware.DashboardControl(Hardware.DashboardControl.ActionEnum.Set, 2))
            AddStatusDisplayLine(New StatusDisplayLine(Me, New Hardware.QaeStatus(Hardware.QaeStatus.DisplayEnum.StatusOverride, -1), button))
        End With

        If _DangerButtonsSafetyMode <> PlayoutSettingsCore.ButtonsSafetyModeEnum.DisplayOnly Then
            button = _Buttons(8).RowButtons(4)

            With button
                ' Guarded by the same safety mode as the other danger keys: under DisplayOnly the
                ' unlock key gets no action and no status line.
                .Actions = New Hardware.OtherDeviceLineActions(New Hardware.QaeControl(Hardware.QaeControl.ActionEnum.Unlock), _DangerButtonsSafetyMode = PlayoutSettingsCore.ButtonsSafetyModeEnum.LEDOnly)
                .RelatedDisplayButtons.Add(New Tuple(Of Integer, Integer)(9, 4))
                AddStatusDisplayLine(New StatusDisplayLine(Me, New Hardware.QaeStatus(Hardware.QaeStatus.DisplayEnum.StatusOverride, -1), button))

                _Buttons(.ColumnIndex + 1).RowButtons(.RowIndex).Actions = .Actions
            End With
        End If


        'QAE Controls
        button = _Buttons(8).RowButtons(5)

        With button
            .Actions = New Hardware.OtherDeviceLineActions(New Hardware.QaeControl(Hardware.QaeControl.ActionEnum.Cancel))
            .RelatedDisplayButtons.Add(New Tuple(Of Integer, Integer)(9, 5))
            AddStatusDisplayLine(New StatusDisplayLine(Me, New Hardware.QaeStatus(Hardware.QaeStatus.DisplayEnum.StatusCancel, -1), button))
            _Buttons(.ColumnIndex + 1).RowButtons(.RowIndex).Actions = .Actions
        End With

        button = _Buttons(8).RowButtons(6)

        With button
            ' Same 2 x 2 pattern as the Up key, anchored at column 8, row 6, so it covers columns
            ' 8 to 9 and rows 6 to 7.
            .Actions = New Hardware.OtherDeviceLineActions(New Hardware.QaeControl(Hardware.QaeControl.ActionEnum.Up))
            _Buttons(.ColumnIndex + 1).RowButtons(.RowIndex).Actions = .Actions
            _Buttons(.ColumnIndex).RowButtons(.RowIndex + 1).Actions = .Actions
            _Buttons(.ColumnIndex + 1).RowButtons(.RowIndex + 1).Actions = .Actions

            .RelatedDisplayButtons.Add(New Tuple(Of Integer, Integer)(.ColumnIndex + 1, .RowIndex))
            .RelatedDisplayButtons.Add(New Tuple(Of Integer, Integer)(.ColumnIndex, .RowIndex + 1))
            .RelatedDisplayButtons.Add(New Tuple(Of Integer, Integer)(.ColumnIndex + 1, .RowIndex + 1))

            AddStatusDisplayLine(New StatusDisplayLine(Me, New Hardware.QaeStatus(Hardware.QaeStatus.DisplayEnum.StatusUp, -1), button))
            AddStatusDisplayLine(New StatusDisplayLine(Me, New Hardware.QaeStatus(Hardware.QaeStatus.DisplayEnum.StatusLower, -1), button, 1))

        End With

    End Sub

    ''' <summary>
    ''' Lays out the XK-12-JS. Its keys are single, with no mirroring and no related LEDs, and only
    ''' columns 0 to 3 and rows 0 to 2 are used, within the 4 x 3 area that HandlePIEHidData scans
    ''' on this model.
    ''' </summary>
    Private Sub SetupXK12JsButtons()
        ' The two media view keys have actions but no status line, so their LEDs are never driven
        ' by status.
        With _Buttons(0).RowButtons(2)
            .Actions = New Hardware.OtherDeviceLineActions(New Hardware.MediaViewControl(Hardware.MediaViewControl.ActionEnum.SwitchToList))
        End With

        With _Buttons(1).RowButtons(2)
            .Actions = New Hardware.OtherDeviceLineActions(New Hardware.MediaViewControl(Hardware.MediaViewControl.ActionEnum.EnterSelection))
        End With

        Dim button = _Buttons(0).RowButtons(0)

        With button
            .Actions = New Hardware.OtherDeviceLineActions(New Hardware.MediaEditorControl(Hardware.MediaEditorControl.ActionEnum.PageLeft))
            AddStatusDisplayLine(New StatusDisplayLine(Me, New Hardware.MediaEditorStatus(Hardware.MediaEditorStatus.DisplayEnum.Status), button))
        End With

        button = _Buttons(0).RowButtons(1)

        With button
            .Actions = New Hardware.OtherDeviceLineActions(New Hardware.MediaEditorControl(Hardware.MediaEditorControl.ActionEnum.PageRight))
            AddStatusDisplayLine(New StatusDisplayLine(Me, New Hardware.MediaEditorStatus(Hardware.MediaEditorStatus.DisplayEnum.Status), button))
        End With

        button = _Buttons(1).RowButtons(0)

        With button
            .Actions = New Hardware.OtherDeviceLineActions(New Hardware.MediaEditorControl(Hardware.MediaEditorControl.ActionEnum.TrackInfo))
            AddStatusDisplayLine(New StatusDisplayLine(Me, New Hardware.MediaEditorStatus(Hardware.MediaEditorStatus.DisplayEnum.Status), button))
        End With


        button = _Buttons(1).RowButtons(1)

        With button
            .Actions = New Hardware.OtherDeviceLineActions(New Hardware.MediaEditorControl(Hardware.MediaEditorControl.ActionEnum.ToneGen))
            AddStatusDisplayLine(New StatusDisplayLine(Me, New Hardware.MediaEditorStatus(Hardware.MediaEditorStatus.DisplayEnum.Status), button))
        End With

        button = _Buttons(2).RowButtons(0)

        With button
            .Actions = New Hardware.OtherDeviceLineActions(New Hardware.MediaEditorControl(Hardware.MediaEditorControl.ActionEnum.StartStop))
            AddStatusDisplayLine(New StatusDisplayLine(Me, New Hardware.MediaEditorStatus(Hardware.MediaEditorStatus.DisplayEnum.Status), button))
        End With


        button = _Buttons(2).RowButtons(2)

        With button
            .Actions = New Hardware.OtherDeviceLineActions(New Hardware.SegEditorControl(Hardware.SegEditorControl.ActionEnum.StartStop))
            AddStatusDisplayLine(New StatusDisplayLine(Me, New Hardware.SegEditorStatus(Hardware.SegEditorStatus.DisplayEnum.Status), button))
            ' The reserved-button line is added with an initial DisplayON state, unlike the other
            ' lines here, which use the default.
            AddStatusDisplayLine(New StatusDisplayLine(Me, New Hardware.SegEditorStatus(Hardware.SegEditorStatus.DisplayEnum.ButtonReserved), button, 1), HardwareLineStateEnum.DisplayON)
        End With


        button = _Buttons(3).RowButtons(0)

        With button
            .Actions = New Hardware.OtherDeviceLineActions(New Hardware.MediaViewControl(Hardware.MediaViewControl.ActionEnum.SelectButtonLeft))
            ' This key's action switches the media view, while its second LED follows the segment
            ' editor alert status, so its action and its light come from different sources.
            AddStatusDisplayLine(New StatusDisplayLine(Me, New Hardware.SegEditorStatus(Hardware.SegEditorStatus.DisplayEnum.StatusAlert), button, 1))
        End With

        button = _Buttons(3).RowButtons(1)

        With button
            .Actions = New Hardware.OtherDeviceLineActions(New Hardware.SegEditorControl(Hardware.SegEditorControl.ActionEnum.OpenML))
            AddStatusDisplayLine(New StatusDisplayLine(Me, New Hardware.SegEditorStatus(Hardware.SegEditorStatus.DisplayEnum.Status), button))
        End With

        button = _Buttons(3).RowButtons(2)

        With button
            .Actions = New Hardware.OtherDeviceLineActions(New Hardware.SegEditorControl(Hardware.SegEditorControl.ActionEnum.Up))
            AddStatusDisplayLine(New StatusDisplayLine(Me, New Hardware.SegEditorStatus(Hardware.SegEditorStatus.DisplayEnum.Status), button))
        End With

    End Sub

    ''' <summary>
    ''' Its backing field _PieDevice is what the rest of the class reads and writes. It is set only
    ''' after SetupInterface succeeds in StartupASync and is cleared by Shutdown or a failed
    ''' startup.
    ''' </summary>
    Friend ReadOnly Property PieDevice As PIEDevice


#Region "Helper Functions"

    Private WithEvents _ShuttleTimer As System.Timers.Timer


    ''' <summary>
    ''' Runs on a timer thread. The device handler sets the shuttle position, and this loop keeps
    ''' passing it to the target until the position returns to zero or the weakly held target is
    ''' gone; either case drops the handler and stops the loop.
    ''' </summary>
    Private Sub _ShuttleTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles _ShuttleTimer.Elapsed
        If _CurrentShuttleHandler IsNot Nothing Then
            Dim value = _CurrentShuttlePositionValue
            If value = 0 Then
                _CurrentShuttleHandler = Nothing
                Exit Sub
            End If
            ' The target is held weakly, so a closed view can be collected while the shuttle is
            ' still held; a failed TryGetTarget ends the loop.
            Dim target As MyriadPlayoutCore6.UI.IJogable = Nothing
            If _CurrentShuttleHandler.TryGetTarget(target) = False Then
                _CurrentShuttleHandler = Nothing
                Exit Sub
            Else
                If target IsNot Nothing Then target.DoShuttleChanged(value)

                ' Reads the shared field again instead of value, so a return to centre that
                ' arrives during DoShuttleChanged stops the repeat.
                If _CurrentShuttlePositionValue <> 0 Then
                    _ShuttleTimer.Start() 'loop if value is not at zero
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Formats one byte as two uppercase hex digits with a leading zero, so 10 gives "0A" and 255
    ''' gives "FF".
    ''' </summary>
    Public Shared Function BinToHex(value As Byte) As String
        Dim builder As New Text.StringBuilder("")
        builder.Append(value.ToString("X2"))
        Return builder.ToString
    End Function


#End Region

    ''' <summary>
    ''' Raw shuttle byte from the last report. HandlePIEHidData compares it with the new byte to
    ''' detect both a change and the start of a shuttle movement.
    ''' </summary>
    Private _CurrentShuttleDeviceValue As Integer = 0
    ''' <summary>
    ''' Signed shuttle position (-7 to 7) shared between the device callback and the shuttle timer;
    ''' it is updated with Interlocked.Exchange and zero means centred.
    ''' </summary>
    Private _CurrentShuttlePositionValue As Integer = 0
    ''' <summary>
    ''' The jogable object that receives jog and shuttle calls. It is held weakly, so the device
    ''' does not keep a closed view alive.
    ''' </summary>
    Private _CurrentShuttleHandler As WeakReference(Of MyriadPlayoutCore6.UI.IJogable)


#End Region


#Region "Buttons"

    ''' <summary>
    ''' Indexed first by column (0 to 9) and then by row (0 to 7), matching the per-bank bitmasks in
    ''' the device report.
    ''' </summary>
    Private ReadOnly _Buttons As New List(Of ButtonsColumn)


#End Region


#End Region

    Public Sub HandlePIEHidError(sourceDevices As PIEDevice, [error] As Integer) Implements PIEErrorHandler.HandlePIEHidError
    End Sub

#Region "New Code"

#Region "Indication Brightness / flash"

    ''' <summary>
    ''' Sends the intensity command byte with the same value for both bytes, so both LED banks get
    ''' the same brightness. It is skipped when no device is open or the device reports a write
    ''' length of 0.
    ''' </summary>
    Private Sub SetLedIntensity(intensity As Byte)
        If _PieDevice IsNot Nothing AndAlso _PieDevice.WriteLength <> 0 Then

            ' The report buffer must be exactly the device's write length, so it is sized from
            ' WriteLength instead of a fixed size. Byte 0 stays 0, and bytes 1 to 3 carry the
            ' command.
            Dim buffer(_PieDevice.WriteLength - 1) As Byte

            buffer(0) = 0
            buffer(1) = &HBB
            buffer(2) = intensity
            buffer(3) = intensity

            ' Retries the write for as long as WriteData returns 0x194 (404) and stops on any
            ' other result; other results are not checked here.
            Dim code = &H194 '404
            While code = &H194
                code = _PieDevice.WriteData(buffer)
            End While

        End If
    End Sub

    ''' <summary>
    ''' Same pattern as SetLedIntensity, with one frequency byte; StartupASync reads it from the
    ''' registry with a default of 35.
    ''' </summary>
    Private Sub SetLedFlashFrequency(frequency As Byte)
        If _PieDevice IsNot Nothing AndAlso _PieDevice.WriteLength <> 0 Then

            Dim buffer(_PieDevice.WriteLength - 1) As Byte

            buffer(0) = 0
            buffer(1) = &HB4
            buffer(2) = frequency
            buffer(3) = 0

            Dim code = &H194 '404
            While code = &H194
                code = _PieDevice.WriteData(buffer)
            End While

        End If
    End Sub

    ''' <summary>
    ''' Writes the same row mask to both LED banks (0 and 1), one report each; mask bit n drives row
    ''' n. SweepClearLEDsAsync animates with it, and Shutdown passes 0 to turn all rows off.
    ''' </summary>
    Private Sub SetRowsLeds(rowMask As Byte)
        If _PieDevice IsNot Nothing AndAlso _PieDevice.WriteLength <> 0 Then

            Dim buffer(_PieDevice.WriteLength - 1) As Byte

            buffer(0) = 0
            buffer(1) = &HB6

            For device = 0 To 1
                buffer(2) = device
                buffer(3) = rowMask

                Dim code = &H194 '404
                While code = &H194
                    code = _PieDevice.WriteData(buffer)
                End While
            Next

        End If
    End Sub

#End Region

#Region "Setting state handling"

    ''' <summary>
    ''' True only while Shutdown runs; StartupASync checks it and refuses to open a device in the
    ''' meantime.
    ''' </summary>
    Private _ShuttingDown As Boolean

    Public Sub Shutdown()

        EnterMethod(DebugMode.MethodEnterExit, "")

        _ShuttingDown = True

        'Shutdown device
        If _PieDevice IsNot Nothing Then
            Try
                ' Turns every row off before closing, so the keypad is not left lit after the
                ' program lets go of it.
                SetRowsLeds(0)
                _PieDevice.CloseInterface()
            Catch ex As Exception
                'could have been unplugged in error condition
            Finally
                ' Cleared in Finally, so the class counts as disconnected even if the LED write or
                ' the close throws.
                _PieDevice = Nothing
            End Try
        End If

        _ShuttingDown = False

        ExitMethod()
    End Sub

    ''' <summary>
    ''' Maps a status change onto the key LEDs. Only the two display references from Status to
    ''' StatusSecondary are handled, and the new state is written only if it differs from the cached
    ''' LedStates entry, which avoids repeat USB writes for unchanged status.
    ''' </summary>
    Protected Overrides Sub SetStatusDisplayLine(line As StatusDisplayLine, newState As HardwareLineStateEnum, pulseDuration As System.TimeSpan)

        ' No device or no writable report means nothing can be shown; the cached state is not
        ' updated either, so a later call after connection still writes.
        If _PieDevice Is Nothing OrElse _PieDevice.WriteLength = 0 Then Exit Sub

        If line?.DeviceLine Is Nothing Then Exit Sub

        Try
            'Generic status
            With line
                If (Not IsInRange(.DisplayReference, CInt(Hardware.LineStatusDisplayEnum.Status), CInt(Hardware.LineStatusDisplayEnum.StatusSecondary))) Then Exit Sub

                Dim xKeysButton = TryCast(.DeviceLine, XKeyButton)

                If xKeysButton Is Nothing Then Exit Sub

                With xKeysButton
                    ' The cache is indexed by display reference, so each key keeps separate
                    ' primary and secondary states.
                    If .LedStates(line.DisplayReference) <> newState Then

                        .LedStates(line.DisplayReference) = newState

                        Dim buttonsToUpdate = New List(Of Tuple(Of Integer, Integer))

                        buttonsToUpdate.Add(New Tuple(Of Integer, Integer)(.ColumnIndex, .RowIndex))

                        If .RelatedDisplayButtons.Count > 0 Then
                            buttonsToUpdate.AddRange(.RelatedDisplayButtons)
                        End If

                        For Each relatedButtonCoords In buttonsToUpdate
                            ' The device numbers keys column by column in groups of 8, so the
                            ' reference is column * 8 + row; column 3 row 5 gives 29, and the
                            ' valid range for 10 columns is 0 to 79.
                            Dim buttonReference = CInt(relatedButtonCoords.Item1 * 8 + relatedButtonCoords.Item2)

                            If IsInRange(buttonReference, 0, 79) Then
                                'There's a certain mapping issue we need to overcome here. If the commands for this device were on the other bank, it means the LED is on Device #02 rather than Device #1
                                If line.DisplayReference = Hardware.LineStatusDisplayEnum.StatusSecondary Then
                                    Select Case _PieDeviceType
                                        Case PiDevicesEnum.XK60, PiDevicesEnum.XK80
                                            buttonReference += 80
                                        Case PiDevicesEnum.XK12JS
                                            buttonReference += 32
                                    End Select
                                End If

                                Dim buffer(_PieDevice.WriteLength - 1) As Byte

                                buffer(0) = 0
                                buffer(1) = &HB5
                                buffer(2) = buttonReference
                                ' States map to value 1 for on/red, 2 for yellow/flash and 0 for
                                ' off; any other state leaves byte 3 at its zeroed default, which
                                ' is the same as off.
                                Select Case newState
                                    Case HardwareLineStateEnum.DisplayRED, HardwareLineStateEnum.DisplayON
                                        buffer(3) = &H1
                                    Case HardwareLineStateEnum.DisplayYELLOW, HardwareLineStateEnum.Flash
                                        buffer(3) = &H2
                                    Case HardwareLineStateEnum.DisplayOFF
                                        buffer(3) = &H0
                                End Select


                                Dim code = &H194 '404
                                While code = &H194
                                    code = _PieDevice.WriteData(buffer)
                                End While

                                ' After the retry loop, any non-zero result is only logged; the
                                ' cached state has already been updated, so a failed write is not
                                ' retried by the next identical status.
                                If code <> 0 Then
                                    AppendDebug("XKeys: pieDevice.WriteData Result '{0}'", code.ToString)
                                End If

                            End If
                        Next
                    End If
                End With
            End With
        Catch ex As Exception
            'ignore error talking to PIE device
            ReportError("updating the K600 display during SetStatusDisplayLine", ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Sets one key to the same state in both banks: the first pass writes the plain reference and
    ''' the second adds the model's bank offset. Unlike the other writers, it assumes _PieDevice is
    ''' not Nothing.
    ''' </summary>
    Private Sub SetLEDState(columnIndex As Integer, rowIndex As Integer, newState As HardwareLineStateEnum)

        Dim buffer(_PieDevice.WriteLength - 1) As Byte

        buffer(0) = 0
        buffer(1) = &HB5
        Dim buttonReference = CInt(columnIndex * 8 + rowIndex)
        ' Returns before any write if the coordinates fall outside the 10 x 8 grid, for example
        ' column 10 or row 8 of column 9.
        If Not IsInRange(buttonReference, 0, 79) Then Exit Sub

        For device = 0 To 1
            'There's a certain mapping issue we need to overcome here. If the commands for this device were on the other bank, it means the LED is on Device #02 rather than Device #1
            If device = 1 Then
                Select Case _PieDeviceType
                    Case PiDevicesEnum.XK60, PiDevicesEnum.XK80
                        buttonReference += 80
                    Case PiDevicesEnum.XK12JS
                        buttonReference += 32
                End Select
            End If

            buffer(2) = buttonReference
            Select Case newState
                Case HardwareLineStateEnum.DisplayRED, HardwareLineStateEnum.DisplayON
                    buffer(3) = 1
                Case HardwareLineStateEnum.DisplayYELLOW, HardwareLineStateEnum.Flash
                    buffer(3) = 2
                Case HardwareLineStateEnum.DisplayOFF
                    buffer(3) = 0
            End Select


            Dim code = &H194 '404
            While code = &H194
                code = _PieDevice.WriteData(buffer)
            End While
        Next

    End Sub

#End Region

#End Region

#Region "Events"

    ''' <summary>
    ''' One physical key: its pressed state from the last report, the cached state of its two LEDs,
    ''' the keys that must light with it, and the actions shared with the other keys of the same
    ''' double or quad key.
    ''' </summary>
    Private Class XKeyButton
        Inherits Hardware.OtherDeviceLineBase
        Public IsPressed As Boolean
        ''' <summary>
        ''' Two entries, for the primary and secondary display references, both starting at the
        ''' enum's default value. SetStatusDisplayLine reads and writes them, and GetState reports
        ''' them.
        ''' </summary>
        Friend ReadOnly LedStates As New List(Of HardwareLineStateEnum)(New HardwareLineStateEnum(0 To 1) {})


        Public RelatedDisplayButtons As List(Of Tuple(Of Integer, Integer)) = New List(Of Tuple(Of Integer, Integer))

        Public Actions As Hardware.OtherDeviceLineActions

        Public ReadOnly Property ColumnIndex As Integer
        Public ReadOnly Property RowIndex As Integer


        Private Sub New()
        End Sub

        Public Sub New(column As Integer, row As Integer)
            Me.New()
            Me._ColumnIndex = column
            Me._RowIndex = row
        End Sub

        Public Overrides Function ToString() As String
            Return String.Format("{0},{1}", Me.ColumnIndex, Me.RowIndex)
        End Function

        ''' <summary>
        ''' Returns the cached LED state for a handled display reference, and -1 cast to the enum
        ''' for any other, which no enum member is shown to use.
        ''' </summary>
        Public Overrides Function GetState(displayReference As Integer) As HardwareLineStateEnum

            If IsInRange(displayReference, CInt(Hardware.LineStatusDisplayEnum.Status), CInt(Hardware.LineStatusDisplayEnum.StatusSecondary)) Then
                Return Me.LedStates(displayReference)
            End If

            Return CType(-1, HardwareLineStateEnum)
        End Function
    End Class

    Friend Enum PiDevicesEnum
        None
        XK60
        XK80
        XK12JS
    End Enum

    ''' <summary>
    ''' Builds its 8 keys with their own column and row coordinates, so each key knows its position
    ''' for the reference arithmetic and the related-key offsets.
    ''' </summary>
    Private Class ButtonsColumn
        'Represents a Button "Column" on the XK owning up to 8 Rows
        Public RowButtons As New List(Of XKeyButton)

        Public ColumnIndex As Integer

        Private Sub New()
        End Sub

        Public Sub New(column As Integer)
            MyBase.New()
            Me.ColumnIndex = column
            For buttonIndex = 0 To 7
                RowButtons.Add(New XKeyButton(column, buttonIndex))
            Next
        End Sub

    End Class

#End Region

    ''' <summary>
    ''' Called by the device library for each input report. It drops reports when no device is open,
    ''' when the report comes from another product ID, or when no user is logged in, unless the
    ''' settings allow use while logged out.
    ''' </summary>
    Public Async Sub HandlePIEHidData(data() As Byte, sourceDevice As PIEDevice, [error] As Integer) Implements PIEDataHandler.HandlePIEHidData
        If _PieDevice Is Nothing OrElse sourceDevice.Pid <> _PieDevice.Pid OrElse (My.Application.CurrentUser Is Nothing And CType(My.Application.PlayoutSettings, PlayoutSettingsCore).Connections.XKeysAllowOperationWhenLoggedOut = False) Then Exit Sub

        ' The key scan reads data(3 + bank) for banks up to 9, that is up to data(12), so shorter
        ' reports are dropped before any index could fail.
        If data.Length < 13 Then
            'Need to have both memories - found in Probe2/3
            Exit Sub
        End If

        Dim maxX = 9
        Dim maxY = 7

        Select Case _PieDeviceType
            Case PiDevicesEnum.XK60, PiDevicesEnum.XK80
                'all key Data is in YML1
                maxX = 9
                maxY = 7
            ' The XK-12-JS uses a smaller scan area and also carries the jog value in data(7) and
            ' the shuttle value in data(8).
            Case PiDevicesEnum.XK12JS
                maxX = 4
                maxY = 3

                'get the jog/shuttle wheel value
                Dim jogShuttleValue As Byte = data(8)
                Dim jogDirectionValue As Byte = data(7)
                ' A shuttle starts only on the move from centre (previous byte 0) to a non-zero
                ' byte; later changes are updates to the same movement.
                Dim isStartOfShuttle As Boolean = (_CurrentShuttleDeviceValue = 0 AndAlso jogShuttleValue <> 0)
                Dim hasShuttleChanged As Boolean = (_CurrentShuttleDeviceValue <> jogShuttleValue)

                If jogDirectionValue <> 0 Or hasShuttleChanged Then
                    'change is for jog or shuttle - both of these apply ONLY to the active object in the given view mode
                    Try
                        Dim currentHandler As MyriadPlayoutCore6.UI.IJogable = Nothing
                        ' The target is looked up again only when none is held or it has been
                        ' collected, so a whole shuttle movement stays with the object that was
                        ' active when it began.
                        If _CurrentShuttleHandler Is Nothing OrElse _CurrentShuttleHandler.TryGetTarget(currentHandler) = False Then
                            'object no longer exists
                            currentHandler = Await DesktopAppShared.GetJoggableItemAsync()
                            ' A handler is kept only for shuttle movement; a jog alone uses the
                            ' looked-up target once without storing it.
                            If currentHandler IsNot Nothing And jogShuttleValue <> 0 Then
                                _CurrentShuttleHandler = New WeakReference(Of MyriadPlayoutCore6.UI.IJogable)(currentHandler)
                            End If
                        End If

                        If currentHandler IsNot Nothing Then
                            Select Case jogDirectionValue
                                Case 1 'jog increasing
                                    ' Jog steps run on the thread pool, so a slow target does not
                                    ' hold up the device callback.
                                    Task.Run(Sub() currentHandler.DoJog(MyriadPlayoutCore6.UI.IJogable.JogDirection.Increasing))
                                Case 255 'jog decreasing
                                    Task.Run(Sub() currentHandler.DoJog(MyriadPlayoutCore6.UI.IJogable.JogDirection.Decreasing))
                                Case 0 'not jogging
                            End Select
                            If hasShuttleChanged Then
                                Interlocked.Exchange(_CurrentShuttleDeviceValue, jogShuttleValue)
                                Select Case jogShuttleValue
                                    ' Clockwise positions come as bytes 1 to 7 and are used as
                                    ' they are.
                                    Case 1 To 7 'jog increasing
                                        Interlocked.Exchange(_CurrentShuttlePositionValue, jogShuttleValue)
                                        If isStartOfShuttle = True Then
                                            ' Start is called before the timer begins repeating,
                                            ' so the target sees DoShuttleStart before any
                                            ' repeated DoShuttleChanged from the timer.
                                            currentHandler.DoShuttleStart(CInt(jogShuttleValue))
                                            _ShuttleTimer?.Start()
                                        End If
                                        Task.Run(Sub() currentHandler.DoShuttleChanged(CInt(jogShuttleValue)))

                                    Case 249 To 255 'jog decreasing
                                        ' Counter-clockwise positions come as 249 to 255 and are
                                        ' read as signed: 250 - 256 gives -6 and 255 gives -1.
                                        Dim shuttlePositionValue As Integer = jogShuttleValue - 256
                                        Interlocked.Exchange(_CurrentShuttlePositionValue, shuttlePositionValue)
                                        If isStartOfShuttle = True Then
                                            currentHandler.DoShuttleStart(shuttlePositionValue)
                                            _ShuttleTimer?.Start()
                                        End If

                                        Task.Run(Sub() currentHandler.DoShuttleChanged(shuttlePositionValue))
                                    Case 0 'not shuttling
                                        ' Back at centre: the position is zeroed and the timer
                                        ' stopped before DoShuttleFinish, so the timer loop cannot
                                        ' send another change after the finish.
                                        Interlocked.Exchange(_CurrentShuttlePositionValue, 0)
                                        _ShuttleTimer?.Stop()
                                        currentHandler.DoShuttleFinish()
                                        _CurrentShuttleHandler = Nothing
                                End Select
                            End If
                        End If
                    Catch ex As Exception
                        ' Any failure resets all shuttle state, so the next report starts a fresh
                        ' movement instead of staying stuck mid-shuttle.
                        ReportError("handling the jog or shuttle", ex)
                        _ShuttleTimer?.Stop()
                        Interlocked.Exchange(_CurrentShuttlePositionValue, 0)
                        Interlocked.Exchange(_CurrentShuttleDeviceValue, 0)
                        _CurrentShuttleHandler = Nothing
                    End Try
                Else
                    ' With no jog, no shuttle change and the shuttle centred, the stored target is
                    ' released, so the next movement picks up whatever is active then.
                    If jogShuttleValue = 0 AndAlso jogDirectionValue = 0 Then
                        _CurrentShuttleHandler = Nothing
                    End If
                End If

        End Select

        For bank = 0 To maxX 'We need to iterate the banks of buttons


            ' Each bank byte is a bitmask of its keys, with bit n for row n: data(5) = 0x05 means
            ' rows 0 and 2 of bank 2 are down.
            Dim bitmask = data(3 + bank)
            For row = 0 To maxY 'on each bank, we need to iterate the buttons

                Dim isPressed = CBool(CLng(bitmask) And CLng(2 ^ row))

                With _Buttons(bank).RowButtons(row)
                    ' Only edges are handled: a key whose bit matches its stored IsPressed is
                    ' skipped, so repeated reports of a held key fire nothing.
                    If isPressed <> .IsPressed Then
                        AppendDebug("XKeys: Change: col:{0},row:{1},pressed:{2}", bank, row, isPressed)
                        .IsPressed = isPressed
                        If .Actions Is Nothing = False Then
                            'Change to the button state
                            With .Actions
                                If isPressed Then
                                    ' PressActionIsActive stops a second press action for the same
                                    ' shared actions object, for example when both halves of a
                                    ' double key are pressed, until a release clears it.
                                    If .PressActionAssignment Is Nothing = False AndAlso .PressActionIsActive = False Then

                                        .PressActionIsActive = True
                                        If .UseDelayedAction Then

                                            ' Copies of the loop values, so the delayed task logs
                                            ' the position of the key that started it.
                                            Dim thisBank = bank
                                            Dim thisRow = row
                                            ' Any earlier pending delayed press for this action is
                                            ' cancelled first, so only the newest press can fire.
                                            .CancelDelayTrigger()
                                            .DelayTriggerCts = New CancellationTokenSource
                                            Dim cancellationToken = .DelayTriggerCts.Token
                                            Task.Run(Async Function()
                                                         Try
                                                             ' A release within the 750 ms calls
                                                             ' CancelDelayTrigger, which cancels this wait, so a
                                                             ' delayed action fires only for a key held for the
                                                             ' full safety delay.
                                                             Await Task.Delay(XKEYS_SAFETY_DELAY, cancellationToken)
                                                             If cancellationToken.IsCancellationRequested = False Then
                                                                 AppendDebug("XKeys: Delayed PressActionAssignment '{0}'", .PressActionAssignment.ToString)
                                                                 Try
                                                                     TriggerItemEvent(.PressActionAssignment, isPressed, String.Format("XKeys({0},{1}", thisBank, thisRow))
                                                                 Catch ex As Exception
                                                                     ReportError("delay triggering the PressActionAssignment event", ex)
                                                                 End Try
                                                             End If
                                                         Catch ex1 As TaskCanceledException
                                                         Catch ex As Exception

                                                         End Try
                                                     End Function, cancellationToken)
                                        Else
                                            AppendDebug("XKeys: PressActionAssignment '{0}'", .PressActionAssignment.ToString)
                                            Try
                                                TriggerItemEvent(.PressActionAssignment, isPressed, String.Format("XKeys({0},{1}", bank, row))
                                            Catch ex As Exception
                                                ReportError("triggering the PressActionAssignment event", ex)
                                            End Try
                                        End If

                                    End If
                                    ' Re-arms the release action on each new press, so every press
                                    ' is followed by at most one release action.
                                    .ReleaseActionIsActive = False
                                Else
                                    ' On release, any delayed press still waiting is cancelled and
                                    ' the press guard is cleared before the release action runs.
                                    .CancelDelayTrigger()
                                    .PressActionIsActive = False
                                    If .ReleaseActionAssignment Is Nothing = False AndAlso .ReleaseActionIsActive = False Then
                                        .ReleaseActionIsActive = True
                                        AppendDebug("XKeys: ReleaseActionAssignment '{0}'", .ReleaseActionAssignment.ToString)
                                        Try
                                            TriggerItemEvent(.ReleaseActionAssignment, isPressed, String.Format("XKeys({0},{1}", bank, row))
                                        Catch ex As Exception
                                            ReportError("triggering the ReleaseActionAssignment event", ex)
                                        End Try
                                    End If
                                End If
                            End With
                        End If
                    End If
                End With

            Next

        Next


        Dim productCode = data(2)


    End Sub

    ''' <summary>
    ''' Opens a device if its product ID is a supported X-keys model and returns True once it is
    ''' ready. Every failure path returns False with _PieDevice left Nothing, and each outcome after
    ''' the model check is tracked as a Startup metric.
    ''' </summary>
    Public Async Function StartupASync(device As PIEDevice) As Task(Of Boolean)

        EnterMethod()

        ' Refuses to start while Shutdown is closing the previous device.
        If _ShuttingDown Then
            ExitMethod("Shutting down")
            Return False
        End If

        If device Is Nothing Then
            ExitMethod("No device specified")
            Return False
        End If

        Dim metricsStringValues As New Dictionary(Of String, String)
        Dim metricsNumericValues As New Dictionary(Of String, Double)

        Try

            Dim deviceName As String = ""
            Dim detectedDeviceEnum As PiDevicesEnum = PiDevicesEnum.None

            'Skip devices not supported by this product
            Select Case device.Pid
                Case &H441 'XK-80 PID#1
                    deviceName = "XK-80 (" & device.Pid.ToString & "=PID #1)"
                    detectedDeviceEnum = PiDevicesEnum.XK80
                Case &H442
                    deviceName = "XK-80 (" & device.Pid.ToString & "=PID #2)"
                    detectedDeviceEnum = PiDevicesEnum.XK80
                Case &H443
                    deviceName = "XK-80 (" & device.Pid.ToString & "=PID #3)"
                    detectedDeviceEnum = PiDevicesEnum.XK80
                Case &H4E2
                    deviceName = "XK-80 (" & device.Pid.ToString & "=PID #4)"
                    detectedDeviceEnum = PiDevicesEnum.XK80

                Case &H461 'XK-60 PID#1
                    deviceName = "XK-60 (" & device.Pid.ToString & "=PID #1)"
                    detectedDeviceEnum = PiDevicesEnum.XK60
                Case &H462
                    deviceName = "XK-60 (" & device.Pid.ToString & "=PID #2)"
                    detectedDeviceEnum = PiDevicesEnum.XK60
                Case &H463 'XK-60 PID#3
                    deviceName = "XK-60 (" & device.Pid.ToString & "=PID #3)"
                    detectedDeviceEnum = PiDevicesEnum.XK60
                Case &H4E6
                    deviceName = "XK-60 (" & device.Pid.ToString & "=PID #4)"
                    detectedDeviceEnum = PiDevicesEnum.XK60

                Case &H426
                    deviceName = "XK-12-JS (" & device.Pid.ToString & "=PID #1)"
                    detectedDeviceEnum = PiDevicesEnum.XK12JS

                Case &H428
                    ExitMethod("unsupported device")
                    Return False
                Case &H4A8
                    ExitMethod("unsupported device")
                    Return False
                Case &H4A9, &H4AA, &H4AB
                    ExitMethod("unsupported device")
                    Return False
                Case &H4C5
                    ExitMethod("unsupported device")
                    Return False
                Case &H4C6, &H4C7, &H4C8
                    ExitMethod("unsupported device")
                    Return False
                Case Else
                    ExitMethod("unsupported device")
                    Return False
            End Select

            metricsStringValues("deviceName") = deviceName

            ' A non-zero result from SetupInterface means the interface did not open. It is
            ' treated as True here, recorded as the result code, and returned as False.
            Dim pieError = device.SetupInterface

            device.suppressDuplicateReports = SuppressDuplicateReports

            If pieError Then
                metricsStringValues("result") = "failedToSetupInterface"
                metricsStringValues("resultCode") = pieError
                _MetricsWatcher.TrackEvent("Startup", metricsStringValues, metricsNumericValues)
                ExitMethod("failed to SetupInterface")
                Return False
            End If

            Try
                _PieDevice = device

                ' Data and error callbacks go to this object, which is why the class implements
                ' both handler interfaces. From here on, HandlePIEHidData can run on the library's
                ' thread.
                _PieDevice.SetDataCallback(Me)
                _PieDevice.SetErrorCallback(Me)
                _PieDevice.callNever = False

                metricsStringValues("result") = "success"
                _MetricsWatcher.TrackEvent("Startup", metricsStringValues, metricsNumericValues)

                ' Set before the LED sweep and SetupButtons, because both the layout choice and
                ' the bank offsets depend on it.
                _PieDeviceType = detectedDeviceEnum

                Await SweepClearLEDsAsync()

                ' Brightness comes from the user's registry section, defaulting to 255 and clamped
                ' to 0 to 255 so the cast to Byte cannot overflow.
                Dim intensity = ToRange(ReadDWord(BRRegistry.HiveConstants.HKEY_CURRENT_USER, PlayoutSettingsCore.SharedHkcuRegistryKey & "\XKeys", "LEDIntensity", 255), 0, 255)
                SetLedIntensity(CType(intensity, Byte))

                Dim flashFrequency = ToRange(ReadDWord(BRRegistry.HiveConstants.HKEY_CURRENT_USER, PlayoutSettingsCore.SharedHkcuRegistryKey & "\XKeys", "LEDFlashFrequency", 35), 0, 255)
                SetLedFlashFrequency(CType(flashFrequency, Byte))

            Catch ex As Exception
                metricsStringValues("result") = "failedToConnect"
                metricsStringValues("exception") = ex.Message
                _MetricsWatcher.TrackEvent("Startup", metricsStringValues, metricsNumericValues)
                _MetricsWatcher.TrackException(ex, "XKeys Startup", metricsStringValues, metricsNumericValues)
                ReportError("connecting to the Pie Device", ex)
                ' Close errors are ignored so the original exception is the one reported, and
                ' _PieDevice is cleared so later calls see no device.
                Try
                    device.CloseInterface()
                Catch
                    'could have been unplugged in error condition
                End Try
                _PieDevice = Nothing

                ExitMethod("Failed due to exception")
                Return False
            End Try

            ' The LEDs were already swept above, so the layout is applied without a second sweep.
            SetupButtons(False)
            ExitMethod("Connected to device " & _PieDevice.ProductString)
            Return True

        Catch ex As Exception
            metricsStringValues("result") = "failedToStartup"
            metricsStringValues("exception") = ex.Message
            _MetricsWatcher.TrackEvent("Startup", metricsStringValues, metricsNumericValues)
            _MetricsWatcher.TrackException(ex, "XKeys Startup", metricsStringValues, metricsNumericValues)
            ReportError("initialising an XKeys Device", ex)
            ExitMethod("Failed due to exception")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Animates a two-row band across the LED rows and ends with all rows off, taking about 10 x 75
    ''' ms. Each step sets bit i (for i up to 7) and clears bit i - 2, so the mask goes 0x01, 0x03,
    ''' 0x06, 0x0C, up to 0xC0, then 0x80, then 0x00 at i = 9.
    ''' </summary>
    Private Async Function SweepClearLEDsAsync() As Task(Of Boolean)

        If _PieDevice Is Nothing Then Return False

        Dim rowMask As Byte = CByte(0)
        For i = 0 To 9
            If i <= 7 Then
                rowMask = CByte(CLng(rowMask) Or CLng(2 ^ i))
                rowMask = CByte(CLng(rowMask) Or CLng(2 ^ i))
            End If
            If i >= 2 Then
                rowMask = CByte(CLng(rowMask) And Not CLng(2 ^ (i - 2)))
                rowMask = CByte(CLng(rowMask) And Not CLng(2 ^ (i - 2)))
            End If
            ' Each step writes the mask to both banks through SetRowsLeds, so both LED banks sweep
            ' together.
            SetRowsLeds(rowMask)
            Await Task.Delay(75)
        Next

        Return True
    End Function

End Class
