Namespace GaldeLio.Directory6
    ''' <summary>The directory events of a station: their id (the station's, 2004, as the program's other station events) and their kind.</summary>
    Public NotInheritable Class StationEvents
        Private Sub New()
        End Sub

        Public Enum SourceEnum
            Station = 2004
        End Enum

        ''' <summary>Numbered after the station's log events (1 and 2).</summary>
        Public Enum EventTypeEnum
            OnAirControllerAcquired = 3
            OnAirControllerReleased = 4
        End Enum
    End Class
End Namespace
