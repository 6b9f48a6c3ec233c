Namespace GaldeLio.MyriadPlayoutCore6
    Partial Public Class FavouritesModel
        ''' <summary>A user's own sets: whoever is logged in may edit them.</summary>
        Public ReadOnly Property CanEditPersonalSets As Boolean
            Get
                Return CurrentUser IsNot Nothing
            End Get
        End Property

        ''' <summary>The sets every user shares: only a user who may change the program's settings may edit them.</summary>
        Public ReadOnly Property CanEditSharedSets As Boolean
            Get
                Return CurrentUser IsNot Nothing AndAlso CurrentUser.MyriadPermissions.General.CanEditApplicationSettings
            End Get
        End Property
    End Class
End Namespace
