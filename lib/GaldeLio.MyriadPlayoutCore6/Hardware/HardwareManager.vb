Imports GaldeLio.HardCoreClient6
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadPlayoutCore6.Hardware
    ''' <summary>
    ''' Holds the control surfaces (mixers, X-keys, MIDI controllers): hands their key actions on as
    ''' OtherDeviceLineEvent and sets the status lines they show.
    ''' </summary>
    Partial Public Class HardwareManager
        Inherits HardwareManagerBase

        ''' <summary>The engine whose players' status lamps the manager sets.</summary>
        Public WithEvents MediaEngine As MediaEngine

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
        ''' Shows newState on every device line and hardware line whose status is of type T with the
        ''' display value display, and the reference where one is given (pulsed for pulseDuration
        ''' where the state pulses). source names the caller.
        ''' </summary>
        Public Sub SetHardwareStatusLines(Of T As LineAssignmentBase)(display As Integer, newState As HardwareLineStateEnum, pulseDuration As TimeSpan, source As String, Optional reference As Integer? = Nothing)
            For Each device In OtherDevices
                Try
                    device.SetStatusLines(Of T)(display, newState, pulseDuration, reference)
                Catch ex As Exception
                    ReportError($"setting the {GetType(T).Name} status lines of {device.Name} ({source})", ex, True)
                End Try
            Next
            For Each line In LineAssignments.Where(Function(l) TypeOf l.Assignment Is T AndAlso l.Assignment.Value = display AndAlso (Not reference.HasValue OrElse l.Assignment.Reference = reference.Value) AndAlso l.State <> newState).ToList
                If newState <> HardwareLineStateEnum.Pulse Then line.State = newState
                Dim setting = SetHardwareLineAsync(line.Address, newState, pulseDuration)
            Next
        End Sub

        ''' <summary>
        ''' A player's status lamps follow it: on while it plays, flashing while it holds an item
        ''' cued or paused, off when it holds none; its PFL lamp follows its preview mode.
        ''' </summary>
        Private Sub MediaEngine_ActionEvent(sender As MediaEngine, player As MediaPlayerBase, e As MediaPlayerState.PlayerEventArgs) Handles MediaEngine.ActionEvent
            Select Case e.Action
                Case MediaPlayerState.PlayerEventArgs.ActionEnum.eCued, MediaPlayerState.PlayerEventArgs.ActionEnum.ePlaying, MediaPlayerState.PlayerEventArgs.ActionEnum.ePaused, MediaPlayerState.PlayerEventArgs.ActionEnum.eClosed
                    Dim state = If(player.State.IsPlaying, HardwareLineStateEnum.On, If(player.State.HasContent, HardwareLineStateEnum.Flash, HardwareLineStateEnum.Off))
                    For Each display In {PlayerStatus.DisplayEnum.Status, PlayerStatus.DisplayEnum.StatusChip, PlayerStatus.DisplayEnum.PlayerState}
                        SetHardwareStatusLines(Of PlayerStatus)(display, state, TimeSpan.Zero, "PlayerAction", player.Reference)
                    Next
                Case MediaPlayerState.PlayerEventArgs.ActionEnum.PreviewModeChanged
                    SetHardwareStatusLines(Of PlayerStatus)(PlayerStatus.DisplayEnum.Pfl, If(player.PreviewMode, HardwareLineStateEnum.On, HardwareLineStateEnum.Off), TimeSpan.Zero, "PlayerPreviewMode", player.Reference)
            End Select
        End Sub
    End Class
End Namespace
