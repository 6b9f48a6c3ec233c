Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>A tile on a station's scheduled log: it asks for a segue to be edited or for hours to be scheduled.</summary>
    Public Interface IViewTileScheduledLog
        Inherits IViewTile

        Class SegEditLogItemEventArgs
            Inherits EventArgs

            Public Property Database As MyriadDatabase
            Public Property StationId As Integer
            Public Property Item As LogItem
            Public Property RelatedItems As List(Of LogItem)
        End Class

        Class ScheduleHoursEventArgs
            Inherits EventArgs

            Public Property Database As MyriadDatabase
            Public Property StationId As Integer
            Public Property Mode As Integer
            Public Property StartHourUtc As Date
            Public Property EndHourUtc As Date
        End Class

        Event SegEditItem(sender As IViewTileScheduledLog, e As SegEditLogItemEventArgs)
        Event ScheduleHours(sender As IViewTileScheduledLog, e As ScheduleHoursEventArgs)
    End Interface

    ''' <summary>A tile that asks for the media grid of a station, at an item.</summary>
    Public Interface IViewTileMediaEditable
        Inherits IViewTile

        Class DisplayMediaGridViewEventArgs
            Inherits EventArgs

            Public Property Database As MyriadDatabase
            Public Property StationId As Integer
            Public Property MediaId As Integer
        End Class
    End Interface
End Namespace
