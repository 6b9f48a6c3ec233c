Imports GaldeLio.HardCoreClient6
Imports GaldeLio.MyriadPlayoutCore6.Hardware

Namespace GaldeLio.MyriadPlayoutCore6
    Partial Public Class QnxtAudioEngine
        ''' <summary>The QAE's status lamps follow its mode: IsRunning and QaeState on while it runs, IsStopped on while it doesn't.</summary>
        Private Sub ShowModeOnHardware(sender As QnxtAudioEngine, e As ModeChangedEventArgs) Handles Me.ModeChangedEvent
            ' Without a hardware manager there are no status lines to set.
            If _HardwareManager Is Nothing Then Return
            ' Worked out once so IsRunning and QaeState get the same state, while IsStopped below
            ' gets the opposite one.
            Dim running = If(QaeState.IsRunning, HardwareLineStateEnum.On, HardwareLineStateEnum.Off)
            _HardwareManager.SetHardwareStatusLines(Of QaeStatus)(QaeStatus.DisplayEnum.IsRunning, running, TimeSpan.Zero, "QaeModeChanged")
            _HardwareManager.SetHardwareStatusLines(Of QaeStatus)(QaeStatus.DisplayEnum.QaeState, running, TimeSpan.Zero, "QaeModeChanged")
            _HardwareManager.SetHardwareStatusLines(Of QaeStatus)(QaeStatus.DisplayEnum.IsStopped, If(QaeState.IsRunning, HardwareLineStateEnum.Off, HardwareLineStateEnum.On), TimeSpan.Zero, "QaeModeChanged")
        End Sub
    End Class
End Namespace
