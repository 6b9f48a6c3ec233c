Namespace GaldeLio.MyriadPlayoutCore6
    ''' <summary>A station's on-air control: which studio puts the station on air.</summary>
    Partial Public Class OnAirControl
        ''' <summary>How the on-air studio is decided: not at all, by day and room, or always (whatever the schedule).</summary>
        Public Enum ControlModeEnum
            Off
            ByDayAndRoom
            ScheduleTypeIndependant
        End Enum
    End Class

    Partial Public Class PlayoutSettingsCore
        Public ReadOnly Property OnAirControl As New OnAirControlSettings

        Public Class OnAirControlSettings
            Public Property ControlMode As MyriadPlayoutCore6.OnAirControl.ControlModeEnum
        End Class
    End Class
End Namespace
