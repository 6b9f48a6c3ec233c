Namespace GaldeLio.MyriadPlayoutCore6
    Partial Public Class PlayoutSettingsCore
        Public ReadOnly Property OnAirControl As New OnAirControlSettings

        Public Class OnAirControlSettings
            Public Property ControlMode As MyriadDatabaseCore6.OnAirControl.ControlModeEnum
        End Class
    End Class
End Namespace
