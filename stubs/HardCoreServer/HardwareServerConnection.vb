' Stand-in for the connection to a HardCore hardware server (the maker's GPIO server, which drives
' the GPI/GPO cards; no such server can be had here). Each device's lines are kept by the
' connection itself: a line set is read back, a pulse (Pulse or Active) turns the line on and off
' again after its duration, and every change is reported through LineStateChanged.
Imports System.Collections.Concurrent
Imports System.Threading.Tasks

Namespace GaldeLio.HardCoreClient6
    Public Class HardwareServerConnection
        Private ReadOnly _Lines As New ConcurrentDictionary(Of Tuple(Of Integer, Integer), HardwareLineStateEnum)

        Public Sub New(serverAddress As String)
            Me.ServerAddress = serverAddress
        End Sub

        Public ReadOnly Property ServerAddress As String
        Public Event LineStateChanged(sender As HardwareServerConnection, e As HardwareEvent)

        Public Function GetLineStateAsync(deviceReference As Integer, lineIndex As Integer) As Task(Of HardwareLineStateEnum)
            Dim state As HardwareLineStateEnum
            Return Task.FromResult(If(_Lines.TryGetValue(Tuple.Create(deviceReference, lineIndex), state), state, HardwareLineStateEnum.Off))
        End Function

        ''' <summary>Sets a line; Pulse and Active (a line pulsed for a given time) turn it on for pulseDuration, then off.</summary>
        Public Async Function SetHardwareLineAsync(deviceReference As Integer, lineIndex As Integer, newState As HardwareLineStateEnum, pulseDuration As TimeSpan) As Task(Of HardwareReturnCodeEnum)
            If lineIndex < 1 Then Return HardwareReturnCodeEnum.Failed
            If newState = HardwareLineStateEnum.Pulse OrElse newState = HardwareLineStateEnum.Active Then
                SetLine(deviceReference, lineIndex, HardwareLineStateEnum.On)
                Await Task.Delay(pulseDuration)
                SetLine(deviceReference, lineIndex, HardwareLineStateEnum.Off)
            Else
                SetLine(deviceReference, lineIndex, newState)
            End If
            Return HardwareReturnCodeEnum.Success
        End Function

        Private Sub SetLine(deviceReference As Integer, lineIndex As Integer, state As HardwareLineStateEnum)
            _Lines(Tuple.Create(deviceReference, lineIndex)) = state
            RaiseEvent LineStateChanged(Me, New HardwareEvent With {.DeviceReference = deviceReference, .LineIndex = lineIndex, .State = state})
        End Sub
    End Class
End Namespace
