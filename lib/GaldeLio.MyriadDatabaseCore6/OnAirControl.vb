Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>A station's on-air control: which studio puts the station on air.</summary>
    Partial Public Class OnAirControl
        ''' <summary>How the on-air studio is decided: not at all, by day and room, always (whatever the schedule), or by a Calrec console.</summary>
        Public Enum ControlModeEnum
            Off
            ByDayAndRoom
            ScheduleTypeIndependant
            AutoCalrec
        End Enum
    End Class
End Namespace
