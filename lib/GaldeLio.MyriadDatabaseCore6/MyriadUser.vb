Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>The user logged in to a Myriad program; the tiles and windows are handed the current one.</summary>
    Public Class MyriadUser
    End Class
End Namespace
