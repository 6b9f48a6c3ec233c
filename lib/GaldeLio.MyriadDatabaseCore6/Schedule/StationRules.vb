Namespace GaldeLio.MyriadDatabaseCore6.Schedule
    ''' <summary>A part of a station's schedule that can be edited (rules, clocks...).</summary>
    Public Interface IScheduleElement
        ReadOnly Property StationId As Integer
    End Interface
End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Schedule.Rules
    ''' <summary>The scheduling rules of a station.</summary>
    Public Class StationRules
        Implements IScheduleElement

        Public ReadOnly Property StationId As Integer Implements IScheduleElement.StationId

        Public Sub New(stationId As Integer)
            Me.StationId = stationId
        End Sub
    End Class
End Namespace
