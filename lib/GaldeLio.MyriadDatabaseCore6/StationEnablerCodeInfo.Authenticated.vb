Namespace GaldeLio.MyriadDatabaseCore6.Stations
    Partial Public Class StationEnablerCodeInfo
        ''' <summary>When the code was last confirmed by the licence server; Nothing when it never was.</summary>
        Public Property LastAuthenticatedUtc As Date?
    End Class
End Namespace
