Namespace GaldeLio.MyriadPlayoutCore6
    Partial Public Class FavouritesModel
        ''' <summary>Sets are changed on behalf of a user: with no one logged in, none may be edited.</summary>
        Public ReadOnly Property CanEditPersonalSets As Boolean
            Get
                Return CurrentUser IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property CanEditSharedSets As Boolean
            Get
                Return CurrentUser IsNot Nothing
            End Get
        End Property
    End Class
End Namespace
