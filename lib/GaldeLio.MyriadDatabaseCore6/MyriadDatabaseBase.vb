Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>A Myriad database's name, its settings and the file locations of its profile.</summary>
    Public MustInherit Class MyriadDatabaseBase
        Public Property DatabaseName As String
        Public Property FileLocations As New SharedSettings.FileLocationsClass
        Public Property DatabaseSettings As New DatabaseSettings
    End Class
End Namespace
