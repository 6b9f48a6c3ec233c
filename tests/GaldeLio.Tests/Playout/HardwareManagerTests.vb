Imports GaldeLio.HardCoreClient6
Imports GaldeLio.MyriadPlayoutCore6.Hardware
Imports Line = GaldeLio.MyriadPlayoutCore6.Hardware.HardwareManagerBase

''' <summary>The hardware lines the program sets and hears, by device (from 1) and line.</summary>
Public Class HardwareManagerTests
    <Fact>
    Public Async Function LineStatesReachTheAssignedLineAndPulsesEnd() As Task
        Dim manager As New HardwareManager
        Dim onAir As New Line.LineAssignment With {.Address = New Line.LineAddress(2, 3), .Assignment = New OACControl(OACControl.ActionEnum.RequestControl)}
        Await manager.StartHardwareManagerAsync(New Dictionary(Of Integer, Line.DeviceConnectionSettings) From {
            {0, New Line.DeviceConnectionSettings With {.DeviceReference = 1}}, {1, New Line.DeviceConnectionSettings With {.DeviceReference = 7}}},
            {onAir}, "test", True)
        Dim heard As New List(Of Boolean)
        AddHandler manager.LineEvent, Sub(sender, assignment, e)
                                          If assignment Is onAir Then heard.Add(e.IsOn)
                                      End Sub

        Assert.True(Await manager.SetHardwareLineAsync(New Line.LineAddress(2, 3), HardwareLineStateEnum.On, TimeSpan.FromSeconds(1)))
        Assert.Equal(HardwareLineStateEnum.On, Await manager.GetHardwareLineStateAsync(New Line.LineAddress(2, 3)))
        Assert.Equal(HardwareLineStateEnum.Off, Await manager.GetHardwareLineStateAsync(New Line.LineAddress(1, 3)))
        Assert.True(Await manager.SetHardwareLineAsync(New Line.LineAddress(2, 3), HardwareLineStateEnum.Pulse, TimeSpan.FromMilliseconds(50)))
        Assert.Equal({True, True, False}, heard.ToArray)
        Assert.Equal(HardwareLineStateEnum.Off, onAir.State)

        ' No device 3, and no line 0.
        Assert.False(Await manager.SetHardwareLineAsync(New Line.LineAddress(3, 1), HardwareLineStateEnum.On, TimeSpan.Zero))
        Assert.Equal(HardwareLineStateEnum.Unknown, Await manager.GetHardwareLineStateAsync(New Line.LineAddress(2, 0)))
    End Function
End Class
