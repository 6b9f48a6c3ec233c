Namespace GaldeLio.MyriadDatabaseCore6
    Partial Public NotInheritable Class DbCoreShared
        ''' <summary>The kind of a favourites set (the callers name each kind two ways); None and item: an item of no set.</summary>
        Public Enum FavouritesTypeEnum
            None = 0
            Personal = 1
            PersonalSet = 1
            [Shared] = 2
            SharedSet = 2
            Network = 3
            NetworkSets = 3
            item = 4
        End Enum
    End Class
End Namespace
