Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>Several media items were imported at once (a media pack): each file's import result.</summary>
    Public Class BulkItemsImportedNotificationMessage
        Public ReadOnly Property Results As List(Of MyriadMedia.ImportMediaFileResult)

        Public Sub New(results As List(Of MyriadMedia.ImportMediaFileResult))
            Me.Results = results
        End Sub
    End Class
End Namespace
