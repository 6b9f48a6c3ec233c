Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadPlayoutCore6
    ''' <summary>A media item as a view shows it: the item and whether it is ready to play.</summary>
    Public Class MediaItemViewModel
        Public Enum PrepStatusEnum
            NotCued
            Cued
        End Enum

        Public Property MediaItem As MediaItem

        Public ReadOnly Property MediaId As Integer
            Get
                Return If(MediaItem Is Nothing, 0, MediaItem.MediaId)
            End Get
        End Property

        Public ReadOnly Property HasPlayableContent As Boolean
            Get
                Return MediaItem IsNot Nothing AndAlso MediaItem.HasPlayableContent
            End Get
        End Property

        Public ReadOnly Property ContentStatus As PrepStatusEnum
            Get
                Return If(HasPlayableContent, PrepStatusEnum.Cued, PrepStatusEnum.NotCued)
            End Get
        End Property
    End Class

    ''' <summary>One slot of a favourites set (FavouriteIndex from 1), holding a media item or none.</summary>
    Public Class FavouriteItemViewModel
        Inherits MediaItemViewModel

        Public Property FavouriteIndex As Integer
        Public Property SetType As MyriadDatabaseCore6.DbCoreShared.FavouritesTypeEnum
        Public Property ItemReference As Integer

        Public Sub New(favouriteIndex As Integer, setType As MyriadDatabaseCore6.DbCoreShared.FavouritesTypeEnum, mediaItem As MediaItem)
            Me.FavouriteIndex = favouriteIndex
            Me.SetType = setType
            Me.MediaItem = mediaItem
        End Sub
    End Class
End Namespace
