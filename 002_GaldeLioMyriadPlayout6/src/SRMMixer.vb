Imports System.IO.Ports
Imports GaldeLio.Common6
Imports GaldeLio.Common6.ErrorHandling
Imports GaldeLio.MyriadPlayout6.My.Resources
Imports GaldeLio.Localisation
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Hardware

Public Class SRMMixer

    Inherits MixerInterface

    Implements IDisposable

    ''' <summary>
    ''' The default layout uses channels 0 to 3 for microphones and 4 to 7 for players, out of 9
    ''' channels in all (indexes 0 to 8).
    ''' </summary>
    Private _NumberChannels As Short = 9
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
    Private _MixerType As String = "SRM"
    Public Overrides ReadOnly Property MixerType As String
        Get
            Return _MixerType
        End Get
    End Property
    ''' <summary>
    ''' Maps each player action to an LED colour on that player's channel; actions not listed leave
    ''' the LED as it is.
    ''' </summary>
    Private Sub _MediaEngine_ActionEvent(sender As MediaEngine, player As MediaPlayerBase, e As MediaPlayerState.PlayerEventArgs) Handles _MediaEngine.ActionEvent
        With player
            ' Player references are 1-based and offset onto the player block: Reference 1 gives 4
            ' + 0 = 4 and Reference 4 gives 7. Reference 6 gives 9, which is outside 0..8 and so
            ' is ignored.
            Dim ChannelIndex As Integer = FirstMyriadChannel + (.Reference - 1)
            If IsInRange(ChannelIndex, 0, NumberChannels - 1) Then
                ' A close that happens while ClosingInProgress turns the LED off. Any other
                ' PlayerClosed falls to the MediaLoad branch below, where it can set a colour if
                ' the player is still playing. The non-short-circuit And evaluates both operands.
                If (e.Action = MediaPlayerState.PlayerEventArgs.ActionEnum.PlayerClosed) And .State.ClosingInProgress Then
                    SetLEDColor(ChannelIndex, ChannelState.LedColorEnum.Off)
                Else
                    Select Case e.Action
                        Case MediaPlayerState.PlayerEventArgs.ActionEnum.PlayerInitialise
                            SetLEDColor(ChannelIndex, ChannelState.LedColorEnum.Off)
                        Case MediaPlayerState.PlayerEventArgs.ActionEnum.PlayerLoadCd, MediaPlayerState.PlayerEventArgs.ActionEnum.PlayerLoad
                            SetLEDColor(ChannelIndex, ChannelState.LedColorEnum.Amber)
                        Case MediaPlayerState.PlayerEventArgs.ActionEnum.MediaLoad, MediaPlayerState.PlayerEventArgs.ActionEnum.PlayerClosed
                            ' When the player is not playing, MediaLoad and PlayerClosed change
                            ' nothing. While it is playing, an AudioCd section also leaves the LED
                            ' unchanged.
                            If .State.IsPlaying Then
                                Select Case .State.CurrentSection
                                    Case MediaPlayerState.CurrentSectionEnum.AudioCd
                                    Case MediaPlayerState.CurrentSectionEnum.PlayToTime
                                        SetLEDColor(ChannelIndex, ChannelState.LedColorEnum.Yellow)
                                    Case MediaPlayerState.CurrentSectionEnum.CueSection2
                                        SetLEDColor(ChannelIndex, ChannelState.LedColorEnum.Red)
                                    Case MediaPlayerState.CurrentSectionEnum.PostFadeSection
                                        SetLEDColor(ChannelIndex, ChannelState.LedColorEnum.Violet)
                                    Case Else
                                        SetLEDColor(ChannelIndex, ChannelState.LedColorEnum.Green)
                                End Select
                            End If
                    End Select
                End If
            End If
        End With
    End Sub

    Private WithEvents _SerialPort As SerialPort

    ''' <summary>
    ''' Runs on the serial port's own event thread, so MessageFromMixer and everything it calls run
    ''' on that thread too.
    ''' </summary>
    Private Sub _SerialPort_DataReceived(sender As Object, e As SerialDataReceivedEventArgs) Handles _SerialPort.DataReceived
        Dim recieveString As String
        ' ReadExisting returns whatever bytes have arrived so far, which may be part of a line or
        ' several lines.
        recieveString = _SerialPort.ReadExisting()

        ' CRLF is collapsed before LF is replaced. In the other order, CRLF would become two CRs
        ' and produce an extra empty line, which MessageFromMixer would then drop.
        recieveString = Replace(recieveString, vbCrLf, vbCr)
        recieveString = Replace(recieveString, vbLf, vbCr)
        ' _SerialBuffer keeps any unterminated tail between events. For example, "!B1\r#2"
        ' dispatches "!B1" and leaves "#2" waiting for its CR.
        _SerialBuffer &= recieveString
        Dim pos As Integer = _SerialBuffer.IndexOf(vbCr, StringComparison.CurrentCultureIgnoreCase)
        While pos >= 0
            Dim ThisString As String = _SerialBuffer.Substring(0, pos)
            _SerialBuffer = _SerialBuffer.Substring(pos + 1)
            MessageFromMixer(ThisString)
            pos = _SerialBuffer.IndexOf(vbCr, StringComparison.CurrentCultureIgnoreCase)
        End While
    End Sub
    Private _SerialBuffer As String = ""

    ''' <summary>
    ''' Commands are dropped when no port exists. The queue is locked because the timer drains it on
    ''' a thread-pool thread.
    ''' </summary>
    Private Sub SendToMixer(sendString As String)
        If _SerialPort IsNot Nothing Then
            SyncLock _SendMessageQueue
                _SendMessageQueue.Enqueue(sendString)
            End SyncLock
            ' The timer is one-shot (AutoReset False), so at most one queued command is written
            ' per 100 ms interval.
            _SendTimer.Start()
        End If
    End Sub
    Private ReadOnly _SendMessageQueue As New Queue(Of String)
    Private WithEvents _SendTimer As System.Timers.Timer

    ''' <summary>
    ''' Sends a single queued command, then restarts the timer only if more remain, which paces a
    ''' burst of commands 100 ms apart.
    ''' </summary>
    Private Sub _SendTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles _SendTimer.Elapsed
        Try
            Dim sendstring As String
            SyncLock _SendMessageQueue
                ' Dequeue throws InvalidOperationException on an empty queue. That exception is
                ' caught by the outer handler, so an extra tick does nothing.
                sendstring = _SendMessageQueue.Dequeue
            End SyncLock
            Try
                If _SerialPort IsNot Nothing AndAlso _SerialPort.IsOpen Then
                    ' WriteLine adds the port's NewLine after the command's own trailing vbCr.
                    _SerialPort.WriteLine(sendstring)
                End If
            Catch ex As Exception
                ' Ignore any errors writing to the port to prevent hanging the thread
            End Try
            SyncLock _SendMessageQueue
                If HasItems(_SendMessageQueue) Then
                    _SendTimer.Start()
                End If
            End SyncLock
        Catch ex As InvalidOperationException
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Closes the port only if it is open, but always clears the reference. It then resets every
    ''' channel's fader, LED and received-state flags, and mic live, to their idle values.
    ''' </summary>
    Private Sub StopConnection()
        '   █ Dispose of any existing connections
        Dim EnterMethodText As String = _EnterMethod()

        '   █ Local variables
        Dim i As Integer
        Dim ex As Exception

        '   █ Close serial connection if created
        If _SerialPort IsNot Nothing Then
            If _SerialPort.IsOpen Then
                Try
                    _SerialPort.Close()
                    _SerialPort.Dispose()
                Catch ex
                End Try
            End If
            _SerialPort = Nothing
        End If

        For i = 0 To NumberChannels - 1
            With ChannelStates(i)
                ProcessFaderStateChangeNotification(i, 0)
                .LedColor = ChannelState.LedColorEnum.Off
                .FaderStateRecieved = False
            End With
        Next i

        MicLiveActive = False

        _ExitMethod("Success")
    End Sub

    Protected Overrides ReadOnly Property UseChannelButtonsAsTrigger As Boolean = True
    Protected Overrides ReadOnly Property AlwaysUseFaderStateAsTrigger As Boolean = False
    Protected Overrides ReadOnly Property SupportsBehaviourForceUseFaderState As Boolean = False

    ''' <summary>
    ''' Handles two line formats. "TYPE:value" carries identity replies. Anything else is a
    ''' two-character code followed by a payload, for example "#23" gives code "#2" and payload "3".
    ''' </summary>
    Public Sub MessageFromMixer(recieveString As String)
        Dim charPosition As Integer
        If recieveString.Length = 0 Then Exit Sub
        Dim valueString As String = ""
        If recieveString.Contains(":") Then
            'Identifier Requests
            Dim requestType As String = ParseLine(recieveString, 0, ":", charPosition, False, False)
            Dim param As String = ""
            If charPosition > 0 Then
                param = recieveString.Substring(charPosition)
            End If
            Select Case requestType.ToUpper
                Case "SER"
                    MixerSerialNumber = param
                Case "UID"
                    MixerUID = param
                Case "VER"
                    MixerFWVersion = param
            End Select
        Else
            If recieveString.Length > 2 Then
                valueString = recieveString.Substring(2)
            End If
            Select Case Left(recieveString, 2).ToUpper
                Case "!B"
                    Select Case valueString.Length
                        ' Payload lengths from 9 to 17 are accepted, but only the first
                        ' NumberChannels hex digits are read, one per channel. Mid is 1-based,
                        ' hence i + 1.
                        Case 9 To 17
                            ' System is 3.11
                            For i As Integer = 0 To NumberChannels - 1
                                Try
                                    ' Bit &H8 of a digit marks the fader open. For example,
                                    ' payload "800000000" opens channel 0 and closes the other
                                    ' eight. A digit that is not hex throws, and that channel is
                                    ' skipped.
                                    If (Convert.ToInt32(Mid(valueString, i + 1, 1), 16) And &H8) <> 0 Then
                                        'this channel is open
                                        FaderOpened(i, True, True)
                                    Else
                                        FaderClosed(i, False, False)
                                    End If
                                Catch ex As Exception

                                End Try
                            Next
                    End Select
                Case "!C"
                    'C= extended status byte (bit0=micLive1,bit1=micLive2), followed by channel '(1-8) status bytes & last channel status 1-7 (bit0=gpi1,bit1=gpi2, bit2-3=led),9-F reserved for future definition)
                    'ask for mic live on/off first (bit0=micLive1), followed by 0-8=mic live off, 9-F = mic live on, in hex.
                    'otherwise checking of mic live's is the same as 3.0
                    If valueString.Length >= 10 Then
                        For i As Integer = 0 To NumberChannels - 1
                            Try
                                If (Convert.ToInt32(Mid(valueString, i + 1, 1), 16) And &H8) <> 0 Then
                                    FaderLine2(i)
                                Else
                                    FaderLine1(i)
                                End If
                            Catch ex As Exception
                                FaderLine1(i)
                            End Try
                        Next
                        Try
                            MicLiveActive = (Convert.ToInt32(Mid(valueString, 10, 1), 16)) <> 0
                        Catch ex As Exception
                            MicLiveActive = False
                        End Try
                    End If
                    ' Sent after every "!C", including one whose payload was too short to parse.
                    SendToMixer("$B0" & vbCr)
                Case "#1"
                    ' The channel is the first payload digit minus one. Val of an empty or
                    ' non-numeric payload is 0, so -1 is passed through as it is.
                    ChannelButtonPressed(Val(Left(valueString, 1)) - 1, Nothing)
                Case "#2"
                    ' Val("3") - 1 gives channel 2. Out-of-range results, including -1 from a
                    ' missing digit, are ignored.
                    Dim channelNum As Integer = Val(Left(valueString, 1)) - 1
                    If (channelNum >= 0) And (channelNum < NumberChannels) Then
                        FaderOpened(channelNum, True, True)
                    End If
                Case "#3"
                    Dim channelNum As Integer = Val(Left(valueString, 1)) - 1
                    If (channelNum >= 0) And (channelNum < NumberChannels) Then
                        FaderClosed(channelNum, False, False)
                    End If
                Case "#4"
                    Dim channelNum As Integer = Val(Left(valueString, 1)) - 1
                    If (channelNum >= 0) And (channelNum < NumberChannels) Then
                        FaderLine1(channelNum)
                        SendLEDColor(channelNum, ChannelStates(channelNum).LedColor)
                    End If
                Case "#5"
                    Dim channelNum As Integer = Val(Left(valueString, 1)) - 1
                    If (channelNum >= 0) And (channelNum < NumberChannels) Then
                        FaderLine2(channelNum)
                        SendLEDColor(channelNum, ChannelState.LedColorEnum.Off)
                    End If
                Case "#6"
                    ' Only digits 1 (off) and 2 (on) change mic live; anything else is ignored.
                    Select Case Val(Left(valueString, 1))
                        Case 1
                            MicLiveActive = False
                        Case 2
                            MicLiveActive = True
                    End Select
            End Select
        End If
    End Sub

    ''' <summary>
    ''' The port itself is not created until StartConnectionAsync; until then SendToMixer discards
    ''' commands. The default port name is COM1.
    ''' </summary>
    Public Sub New(mediaEngine As MediaEngine, hardwareManager As HardwareManager)
        MyBase.New(mediaEngine, hardwareManager)
        ConnectionSettings = "COM1"
        _SendTimer = New System.Timers.Timer(100) With {.AutoReset = False}
    End Sub
    Protected Overrides Sub SetStatusDisplayLine(line As OtherDeviceBase.StatusDisplayLine, newState As HardCoreClient6.HardwareLineStateEnum, pulseDuration As TimeSpan)
    End Sub

    Private disposedValue As Boolean ' To detect redundant calls

    ''' <summary>
    ''' Closes the port only if it is open, and always disposes the timer. disposedValue is set even
    ''' when disposing is False, so a later Dispose(True) does nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If _SerialPort IsNot Nothing Then
                    If _SerialPort.IsOpen Then
                        Try
                            _SerialPort.Close()
                            _SerialPort.Dispose()
                        Catch ex As Exception
                        End Try
                    End If
                    _SerialPort = Nothing
                End If
                _SendTimer.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub
    ''' <summary>
    ''' Awaiting an already completed task means the whole method runs synchronously on the caller's
    ''' thread, including the sleeps below.
    ''' </summary>
    Public Overrides Async Function StartConnectionAsync(isReconnecting As Boolean) As Task(Of BooleanResult)
        Dim EnterMethodText As String = _EnterMethod()
        Await Task.CompletedTask
        If String.IsNullOrEmpty(ConnectionSettings) Then
            _ExitMethod("No connection string")
            Return New BooleanResult(False, GeneralResources.NoConnectionStringText)
        End If

        '   █ Dispose of any prior connection
        StopConnection()

        '   █ Create a serial port
        _SerialPort = New SerialPort() With {
            .ReceivedBytesThreshold = 1,
            .BaudRate = 115200,
            .Parity = Parity.Even,
            .DataBits = 8,
            .StopBits = StopBits.One,
            .ReadBufferSize = 1024,
            .WriteBufferSize = 512,
            .Handshake = Handshake.None
        }
        With _SerialPort
            Try
                ' Assigning PortName validates the name, so a malformed setting fails here before
                ' Open is attempted.
                .PortName = ConnectionSettings  '   ensure the port number is correctly set here, if not then an exception will be thrown.
            Catch ex As Exception
                Dim errorReportingId As String = ReportError($"setting the connection to the SRM to use {ConnectionSettings}", ex)
                _ExitMethod("failed")
                Return New BooleanResult(errorReportingId, ex)
            End Try
            Try
                .Open()
            Catch ex As UnauthorizedAccessException
                Dim errorReportingId As String = ReportError($"opening the connection to the SRM because the connection is already in use by another application", ex)
                _ExitMethod("failed")
                Return New BooleanResult(errorReportingId, ex)
            Catch ex As ArgumentOutOfRangeException
                Dim errorReportingId As String = ReportError($"opening the connection to the SRM because the configuration is not valid", ex)
                _ExitMethod("failed")
                Return New BooleanResult(errorReportingId, ex)
            Catch ex As ArgumentException
                Dim errorReportingId As String = ReportError($"opening the connection to the SRM because the COM Port specified cannot be found", ex)
                _ExitMethod("failed")
                Return New BooleanResult(errorReportingId, ex)
            Catch ex As Exception
                Dim errorReportingId As String = ReportError($"opening the connection to the SRM", ex)
                _ExitMethod("failed")
                Return New BooleanResult(errorReportingId, ex)
            End Try
        End With


        '   █ Send the first command to the mixer
        _Append("Sending SER,UID,VER Requests")
        ' These queued commands go out 100 ms apart through the send timer, in the order they were
        ' queued.
        SendToMixer("SER:" & vbCr)
        SendToMixer("UID:" & vbCr)
        SendToMixer("VER:" & vbCr)

        '   █ Ask for all of the led statuses
        _Append("Requesting extended channel statuses")
        SendToMixer("$C0" & vbCr)


        '   █ Initialise the LEDs so that they give some indication of what's going on
        For i As Integer = FirstMyriadChannel To FirstMyriadChannel + NumberMyriadChannels - 1
            SendLEDColor(i, ChannelStates(i).LedColor)
            Threading.Thread.Sleep(100)
        Next

        _ExitMethod("Success")
        Return New BooleanResult(True)
    End Function

    ''' <summary>
    ''' Runs StopConnection synchronously; the returned task is already complete when the method
    ''' returns.
    ''' </summary>
    Public Overrides Async Function StopConnectionAsync() As Task

        Await Task.CompletedTask

        StopConnection()

    End Function

End Class
