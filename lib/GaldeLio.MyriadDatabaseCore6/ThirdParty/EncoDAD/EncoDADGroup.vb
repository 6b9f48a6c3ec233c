Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>A row of the ENCO DAD GROUPS.DBF table; each group becomes a Category attribute.</summary>
    Public Class EncoDADGroup
        Public Property GROUP As String
        Public Property DESCRIPT As String
    End Class
End Namespace
