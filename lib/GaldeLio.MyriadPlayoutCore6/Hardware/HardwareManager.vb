Imports GaldeLio.HardCoreClient6
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadPlayoutCore6.Hardware
    ''' <summary>
    ''' Holds the control surfaces (mixers, X-keys, MIDI controllers): hands their key actions on as
    ''' OtherDeviceLineEvent and sets the status lines they show.
    ''' </summary>
    Partial Public Class HardwareManager
        Inherits HardwareManagerBase

        Public Property MediaEngine As MediaEngine

        Private ReadOnly _OtherDevices As New List(Of OtherDeviceBase)
        Public ReadOnly Property OtherDevices As List(Of OtherDeviceBase)
            Get
                SyncLock _OtherDevices
                    Return _OtherDevices.ToList
                End SyncLock
            End Get
        End Property

        Public Sub AddOtherDevice(device As OtherDeviceBase)
            SyncLock _OtherDevices
                If device Is Nothing OrElse _OtherDevices.Contains(device) Then Return
                _OtherDevices.Add(device)
            End SyncLock
            AddHandler device.LineActionEvent, AddressOf Device_LineActionEvent
        End Sub

        Public Sub RemoveOtherDevice(device As OtherDeviceBase)
            SyncLock _OtherDevices
                If device Is Nothing OrElse Not _OtherDevices.Remove(device) Then Return
            End SyncLock
            RemoveHandler device.LineActionEvent, AddressOf Device_LineActionEvent
        End Sub

        Private Sub Device_LineActionEvent(sender As OtherDeviceBase, assignment As LineAssignmentBase, isOn As Boolean, sourceReference As String)
            RaiseOtherDeviceLineEvent(New OtherDeviceLineEventArgs With {.Device = sender, .Assignment = assignment, .IsOn = isOn, .SourceReference = sourceReference})
        End Sub

        ''' <summary>
        ''' Shows newState on every device line whose status is of type T with the display value
        ''' display (pulsed for pulseDuration where the state pulses). source names the caller.
        ''' </summary>
        Public Sub SetHardwareStatusLines(Of T As LineAssignmentBase)(display As Integer, newState As HardwareLineStateEnum, pulseDuration As TimeSpan, source As String)
            For Each device In OtherDevices
                Try
                    device.SetStatusLines(Of T)(display, newState, pulseDuration)
                Catch ex As Exception
                    ReportError($"setting the {GetType(T).Name} status lines of {device.Name} ({source})", ex, True)
                End Try
            Next
        End Sub
    End Class
End Namespace
