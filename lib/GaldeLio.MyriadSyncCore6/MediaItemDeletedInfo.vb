Namespace GaldeLio.MyriadSyncCore6
    ''' <summary>A media item deleted from the Myriad database, and when.</summary>
    Public Class MediaItemDeletedInfo
        Public Property MediaId As Integer
        Public Property GroupId As Integer
        Public Property DeletedDateUtc As Date
    End Class
End Namespace
