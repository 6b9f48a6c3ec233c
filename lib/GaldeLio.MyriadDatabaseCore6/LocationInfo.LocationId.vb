Namespace GaldeLio.MyriadDatabaseCore6
    Partial Public Class LocationInfo
        ''' <summary>The location's key in table Locations.</summary>
        Public Property LocationId As Integer
    End Class
End Namespace
