Namespace GaldeLio.MyriadPlayoutCore6.Hardware
    Partial Public Class HardwareManagerBase
        Partial Public Class DeviceConnectionInfo
            ''' <summary>A copy of the connection's settings to edit; it holds no server connection.</summary>
            Public Function GetCopy() As DeviceConnectionInfo
                Return New DeviceConnectionInfo With {.DeviceConnection = New DeviceConnectionSettings With {.ServerAddress = DeviceConnection?.ServerAddress, .DeviceReference = If(DeviceConnection?.DeviceReference, 0)}}
            End Function
        End Class
    End Class
End Namespace
