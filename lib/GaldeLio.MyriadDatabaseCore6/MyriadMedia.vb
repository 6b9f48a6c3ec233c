Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>The media items of a Myriad database (table Media).</summary>
    Partial Public Class MyriadMedia
        Public Property Database As MyriadDatabase

        Public Sub New(database As MyriadDatabase)
            Me.Database = database
        End Sub
    End Class
End Namespace
