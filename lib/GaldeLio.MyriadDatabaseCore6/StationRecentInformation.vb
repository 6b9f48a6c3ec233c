Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>What a station has done recently, handed by the station to its views.</summary>
    Public Class StationRecentInformation
    End Class
End Namespace
