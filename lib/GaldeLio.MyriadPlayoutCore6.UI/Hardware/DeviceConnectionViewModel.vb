Imports GaldeLio.MyriadPlayoutCore6.Hardware

Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>One of the hardware settings' device connections, with its place in the list.</summary>
    Public Class DeviceConnectionViewModel
        Public ReadOnly Property Index As Integer
        Public ReadOnly Property DeviceConnection As HardwareManagerBase.DeviceConnectionInfo

        ''' <summary>
        ''' Index is the list position the caller gives. HardwareSettingsWindow passes the count
        ''' before adding, so indexes run 0, 1, 2 in order.
        ''' </summary>
        Sub New(index As Integer, deviceConnection As HardwareManagerBase.DeviceConnectionInfo)
            Me.Index = index
            Me.DeviceConnection = deviceConnection
        End Sub

        ''' <summary>
        ''' Gives, for example, "2: host #5". With no connection, the null-conditional chain leaves
        ''' both values blank, giving "2:  #".
        ''' </summary>
        Public ReadOnly Property Description As String
            Get
                Return $"{Index}: {DeviceConnection?.DeviceConnection?.ServerAddress} #{DeviceConnection?.DeviceConnection?.DeviceReference}"
            End Get
        End Property
    End Class
End Namespace
