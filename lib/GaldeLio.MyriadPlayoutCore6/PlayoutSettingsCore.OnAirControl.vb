Namespace GaldeLio.MyriadPlayoutCore6
    Partial Public Class PlayoutSettingsCore
        ''' <summary>
        ''' Until set, ControlMode and LockLevel hold the zero value of their enums and
        ''' TakeAtLogStart is False. The property is ReadOnly, so this object is created once and
        ''' never replaced.
        ''' </summary>
        Public ReadOnly Property OnAirControl As New OnAirControlSettings

        Public Class OnAirControlSettings
            Public Property ControlMode As MyriadDatabaseCore6.OnAirControl.ControlModeEnum
            Public Property LockLevel As MyriadDatabaseCore6.OnAirControl.LockLevelEnum
            ''' <summary>Whether the studio takes on-air control when its log starts.</summary>
            Public Property TakeAtLogStart As Boolean
        End Class
    End Class
End Namespace
