Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>A Myriad database's name, its settings and the file locations of its profile.</summary>
    Partial Public MustInherit Class MyriadDatabaseBase
        Public Property DatabaseName As String
        Public Property FileLocations As New SharedSettings.FileLocationsClass
        Public Property DatabaseSettings As New DatabaseSettings
        ''' <summary>The user logged in to the program using the database.</summary>
        Public Property CurrentUser As MyriadUser
    End Class
End Namespace
