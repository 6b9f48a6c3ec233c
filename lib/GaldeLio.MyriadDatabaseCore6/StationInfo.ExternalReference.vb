Namespace GaldeLio.MyriadDatabaseCore6
    Partial Public Class StationInfo
        ''' <summary>The reference the station shares with the split master and split stations of its network.</summary>
        Public Property ExternalReference As String = ""
    End Class
End Namespace
