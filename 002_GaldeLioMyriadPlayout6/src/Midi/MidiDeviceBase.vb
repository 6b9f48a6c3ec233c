' Provides the shared base for MIDI control-surface devices: derived classes open their ports
' through the protected StartupAsync, decode incoming messages and set up buttons, while this
' class serialises outgoing traffic. Short messages and raw byte buffers both pass through one
' semaphore, so only one send to the output port runs at a time. A one-shot 50 ms timer forwards
' the current shuttle position to a weakly held IJogable and re-arms itself until the position is
' zero or the target has been collected. Shutdown, message decoding, sysex and button setup are
' left to derived classes.
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6.Hardware
Imports GaldeLio.MyriadPlayoutCore6.UI
Imports NAudio.Midi

Namespace Midi
Public MustInherit Class MidiDeviceBase
    Inherits OtherDeviceBase

    Protected ReadOnly _MetricsWatcher As New ObjectWatcher(Me)

    Protected MIDI_SAFETY_DELAY As TimeSpan = TimeSpan.FromMilliseconds(750)
    Protected _Device As MidiManager.SupportedMidiDevice
    Protected _MidiDeviceChannels As List(Of MidiDeviceChannel)
    Protected WithEvents _MediaEngine As MediaEngine
    Protected _MidiIn As MidiIn
    Protected _MidiOut As MidiOut
    Protected _SendMessageSemaphoreSlim As New SemaphoreSlim(1)
    Protected _ProcessingMessageSemaphore As New SemaphoreSlim(1)
    Protected ReadOnly _Buttons As New Dictionary(Of Integer, MidiButton)
    Public Property SuppressDuplicateReports As Boolean = False
    Private _CurrentShuttleDeviceValue As Integer = 0
    Private _CurrentShuttlePositionValue As Integer = 0
    Private WithEvents _ShuttleTimer As Global.System.Timers.Timer
    ''' <summary>
    ''' Held weakly so an active shuttle does not keep its target alive; a collected target simply
    ''' ends the shuttle loop.
    ''' </summary>
    Protected _CurrentShuttleHandler As WeakReference(Of IJogable)

    Protected _ShuttingDown As Boolean

    Public Sub New(mediaEngine As MediaEngine)
        _MediaEngine = mediaEngine
        ' AutoReset is False, so each Start yields exactly one tick and the handler re-arms it,
        ' which keeps ticks from overlapping.
        _ShuttleTimer = New Global.System.Timers.Timer() With {.Interval = 50, .AutoReset = False}
    End Sub

    Private Sub _ShuttleTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles _ShuttleTimer.Elapsed
        If _CurrentShuttleHandler Is Nothing Then Return
        ' The position is read once, so the value checked for zero is the value sent.
        Dim shuttleValue As Integer = _CurrentShuttlePositionValue
        If shuttleValue = 0 Then
            _CurrentShuttleHandler = Nothing
            Return
        End If
        Dim result As IJogable = Nothing
        If Not _CurrentShuttleHandler.TryGetTarget(result) Then
            _CurrentShuttleHandler = Nothing
            Return
        End If
        result?.DoShuttleChanged(shuttleValue)
        ' Re-read after the send, so a position that became zero meanwhile stops the loop.
        If _CurrentShuttlePositionValue <> 0 Then
            _ShuttleTimer.Start()
        End If
    End Sub

    Public MustOverride Overloads Function StartupAsync(device As MidiManager.SupportedMidiDevice, silentMode As Boolean) As Task(Of Boolean)

    ''' <summary>Opens the device's MIDI ports (those given, else by its indexes), listens to its input and sets up its buttons.</summary>
    Protected Overloads Async Function StartupAsync(device As MidiManager.SupportedMidiDevice, silentMode As Boolean, midiIn As MidiIn, midiOut As MidiOut) As Task(Of Boolean)
        Try
            _Device = device
            _MidiIn = If(midiIn, New MidiIn(device.InDeviceIndex))
            _MidiOut = If(midiOut, New MidiOut(device.OutDeviceIndex))
            ' The handler is attached before Start so no early message is missed.
            AddHandler _MidiIn.MessageReceived, AddressOf MidiInDeviceMessageReceived
            _MidiIn.Start()
            ' Passing True asks the derived setup to clear the LEDs on every startup.
            Await SetupButtonsAsync(True)
            Return True
        Catch ex As Exception
            ' Any failure, including opening a port, is reported (quietly when silentMode is set)
            ' and turned into a False result.
            ReportError($"opening the MIDI device {device?.InDeviceInfo.ProductName}", ex, silentMode)
            Return False
        End Try
    End Function
    Public MustOverride Function ShutdownAsync() As Task

    Protected MustOverride Sub MidiInDeviceMessageReceived(sender As Object, e As MidiInMessageEventArgs)

    ''' <summary>
    ''' Async Sub wrapper for fire-and-forget callers, which cannot await completion.
    ''' </summary>
    Friend Async Sub SendMidiMessage(message As MidiEvent) 'Send midi event (Note Changes)
        Await SendMidiMessageAsync(message)
    End Sub

    Friend Async Function SendMidiMessageAsync(message As MidiEvent) As Task 'Send midi event (Note Changes)
        If _MidiOut Is Nothing Then Return
        ' If the lock is not obtained within 750 ms, the message is not sent and the call returns
        ' normally.
        If Await _SendMessageSemaphoreSlim.WaitAsync(750) Then

            Try
                Try
                    ' Errors from the port do not propagate, and the Finally still frees the lock.
                    _MidiOut.Send(message.GetAsShortMessage)
                Catch ex As Exception

                End Try
            Finally
                _SendMessageSemaphoreSlim.Release()
            End Try
        End If
    End Function

    Friend Async Function SendBytesAsync(message As Byte()) As Task 'Send midi event (Note Changes)
        If _MidiOut Is Nothing Then Return
        If Await _SendMessageSemaphoreSlim.WaitAsync(750) Then

            Try
                Try
                    ' Sends the whole buffer as given, sharing the same lock as short messages.
                    _MidiOut.SendBuffer(message)
                Catch ex As Exception

                End Try
            Finally
                _SendMessageSemaphoreSlim.Release()
            End Try
        End If
    End Function

    Friend Overridable Async Function SetLcdDisplayASync(channelNumber As Integer, rowNumber As Integer, message As String) As Task
        ' Default does nothing and completes at once; devices with displays override it.
        Await Task.CompletedTask
    End Function

    Public Overridable Async Function MoveFaderAsync(channel As Integer, newVolume As Single) As Task
        ' Default does nothing; only devices with motorised faders need to override it.
        Await Task.CompletedTask
    End Function

    Friend MustOverride Function SetupButtonsAsync(clearLeds As Boolean) As Task

    Friend MustOverride Function SendSysexAsync(message() As Byte) As Task

End Class
End Namespace
