Namespace GaldeLio.HardCoreClient6
    ''' <summary>A hardware line's change: the line (from 1) and whether it is now on.</summary>
    Public Class HardwareEvent
        Inherits EventArgs

        Public Property DeviceReference As Integer
        Public Property LineIndex As Integer
        Public Property State As HardwareLineStateEnum
        Public ReadOnly Property IsOn As Boolean
            Get
                Return State = HardwareLineStateEnum.On
            End Get
        End Property
    End Class
End Namespace
