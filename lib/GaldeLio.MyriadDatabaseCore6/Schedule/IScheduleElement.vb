Namespace GaldeLio.MyriadDatabaseCore6.Schedule
    ''' <summary>A part of a station's schedule that a tile can ask the program to edit (a station's rules, ...).</summary>
    Public Interface IScheduleElement
    End Interface
End Namespace
