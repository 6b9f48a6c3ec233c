Namespace GaldeLio.MyriadMediaEngineCore6
    Partial Public Class MediaDeviceBase
        ''' <summary>The states a device's lookups ask for, as flags.</summary>
        <Flags>
        Public Enum StatusBaseEnum
            None = 0
            OpenFault = 1
        End Enum
    End Class
End Namespace
