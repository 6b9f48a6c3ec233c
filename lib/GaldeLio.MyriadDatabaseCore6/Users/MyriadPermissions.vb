Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>What a user may do in the Myriad programs, by area.</summary>
    Public Class MyriadPermissions
        Public Property MediaItems As New MediaItemPermissions

        ''' <summary>The user's rights over media items.</summary>
        Public Class MediaItemPermissions
            ''' <summary>The first media id of the user's own range (0 when the user has none).</summary>
            Public Property PersonalMediaRangeStartId As Integer
        End Class
    End Class
End Namespace
