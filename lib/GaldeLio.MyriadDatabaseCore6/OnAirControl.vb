Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>A station's on-air control: which studio puts the station on air.</summary>
    Partial Public Class OnAirControl
        ''' <summary>How the on-air studio is decided: not at all (NoControl), by day and room (shared between studios), always (whatever the schedule: this studio keeps exclusive control), or by a Calrec console (active).</summary>
        Public Enum ControlModeEnum
            Off
            ByDayAndRoom
            ScheduleTypeIndependant
            AutoCalrec
            NoControl = Off
            [Shared] = ByDayAndRoom
            Exclusive = ScheduleTypeIndependant
            MaintainOnAirControl = ScheduleTypeIndependant
            Active = AutoCalrec
        End Enum
    End Class
End Namespace
