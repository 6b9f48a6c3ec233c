Namespace GaldeLio.MyriadDatabaseCore6
    Partial Public Class StationInfo
        Inherits MyriadCore6.Directory.SystemObject
    End Class
End Namespace
