Namespace GaldeLio.MyriadDatabaseCore6
    Partial Public Class StationSettings
        Partial Public Class QaeSettings
            ''' <summary>How many of the log's items wait cued behind those playing.</summary>
            Public Property MaxNumberCuedActiveItems As Integer = 3
        End Class
    End Class
End Namespace
