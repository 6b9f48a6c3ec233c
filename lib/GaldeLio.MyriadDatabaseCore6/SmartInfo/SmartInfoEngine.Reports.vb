Imports GaldeLio.MyriadDatabaseCore6.SmartInfo.Custom
Imports GaldeLio.MyriadDatabaseCore6.SmartInfo.Traffic
Imports GaldeLio.MyriadDatabaseCore6.SmartInfo.Weather

Namespace GaldeLio.MyriadDatabaseCore6.SmartInfo
    Partial Public Class SmartInfoEngine
        Public Class SmartInfoChangedEventArgs
            Inherits EventArgs
            Public Property SmartInfo As SmartInfoItem
        End Class

        Public Class SmartInfoWeatherChangedEventArgs
            Inherits EventArgs
            Public Property SmartInfoWeatherReport As WeatherReport
        End Class

        Public Class SmartInfoTrafficChangedEventArgs
            Inherits EventArgs
            Public Property TrafficReport As TrafficReport
        End Class

        Public Class CustomTabReportUpdatedEventArgs
            Inherits EventArgs
        End Class

        Public Event SmartInfoChanged(sender As SmartInfoEngine, e As SmartInfoChangedEventArgs)
        Public Event SmartInfoUpdated(sender As SmartInfoEngine, e As SmartInfoChangedEventArgs)
        Public Event SmartInfoWeatherChanged(sender As SmartInfoEngine, e As SmartInfoWeatherChangedEventArgs)
        Public Event SmartInfoTrafficChanged(sender As SmartInfoEngine, e As SmartInfoTrafficChangedEventArgs)
        Public Event CustomTabReportUpdated(sender As SmartInfoEngine, e As CustomTabReportUpdatedEventArgs)

        ''' <summary>What the engine shows now.</summary>
        Public Property SmartInfo As SmartInfoItem
        Public Property SmartInfoWeatherReport As WeatherReport
        Public Property LatestTrafficReport As TrafficReport
        Public Property LatestCustomTab1Report As CustomTabReport
    End Class

    ''' <summary>The information a SmartInfo engine shows about the item that plays.</summary>
    Public Class SmartInfoItem
    End Class
End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.SmartInfo.Weather
    ''' <summary>A weather report shown by SmartInfo, passed on to remote clients as it is.</summary>
    Public Class WeatherReport
    End Class
End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.SmartInfo.Traffic
    ''' <summary>A traffic report shown by SmartInfo, passed on to remote clients as it is.</summary>
    Public Class TrafficReport
    End Class
End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.SmartInfo.Custom
    ''' <summary>A custom SmartInfo tab's report, passed on to remote clients as it is.</summary>
    Public Class CustomTabReport
    End Class
End Namespace
