Namespace GaldeLio.MyriadDatabaseCore6.Schedule.Rules
    ''' <summary>The scheduling rules of one station.</summary>
    Public Class StationRules
        Implements IScheduleElement

        Public Property StationId As Integer
    End Class
End Namespace
