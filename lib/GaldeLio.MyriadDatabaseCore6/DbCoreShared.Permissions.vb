Namespace GaldeLio.MyriadDatabaseCore6
    Partial Public NotInheritable Class DbCoreShared
        ''' <summary>
        ''' Whether the user may write the item of this media id: it lies in one of the user's write
        ''' ranges. With no user logged in (no security) every item may be written.
        ''' </summary>
        Public Shared Function CanEditMediaItem(mediaId As Integer, user As MyriadUser) As Boolean
            If user Is Nothing Then Return True
            Return user.MyriadPermissions.MediaItems.WriteRanges.Any(Function(r) mediaId >= r.StartId AndAlso mediaId <= r.EndId)
        End Function
    End Class
End Namespace
