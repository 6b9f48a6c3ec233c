Namespace GaldeLio.MyriadDatabaseCore6.UI.Scheduling
    ''' <summary>A station's scheduled log hours in a window of their own.</summary>
    Public Class ScheduleLogWindow
        Inherits Window

        Public ReadOnly Property ScheduleLogControl As New ScheduleLogView
        Public ReadOnly Property DisplayShowScheduledLogOption As Boolean

        ''' <summary>
        ''' The database, station and hour range are set on the view before SetMode, because SetMode
        ''' refreshes the details at once and that read needs all of them. The title is taken from
        ''' the view after the refresh. DisplayShowScheduledLogOption is only stored here.
        ''' </summary>
        Sub New(database As MyriadDatabase, stationId As Integer, mode As Integer, displayShowScheduledLogOption As Boolean, startHourUtc As Date, endHourUtc As Date, appCallback As IAppCallback)
            Me.DisplayShowScheduledLogOption = displayShowScheduledLogOption
            With ScheduleLogControl
                .MyriadDatabase = database
                .StationId = stationId
                .AppCallback = appCallback
                .StartHourUtc = startHourUtc
                .EndHourUtc = endHourUtc
            End With
            SetMode(mode)
            Title = ScheduleLogControl.TileTitle
            Content = ScheduleLogControl
        End Sub

        ''' <summary>
        ''' Changing the mode reloads the view's details immediately, not on the next render.
        ''' </summary>
        Public Sub SetMode(mode As Integer)
            ScheduleLogControl.Mode = mode
            ScheduleLogControl.RefreshDetails()
        End Sub
    End Class
End Namespace
