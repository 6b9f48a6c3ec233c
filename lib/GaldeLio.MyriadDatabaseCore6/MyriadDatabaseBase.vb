Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>A Myriad database's name and the file locations of its profile.</summary>
    Public MustInherit Class MyriadDatabaseBase
        Public Property DatabaseName As String
        Public Property FileLocations As New SharedSettings.FileLocationsClass
    End Class
End Namespace
