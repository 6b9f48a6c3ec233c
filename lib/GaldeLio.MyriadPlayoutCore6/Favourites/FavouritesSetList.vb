Namespace GaldeLio.MyriadPlayoutCore6
    ''' <summary>The sets of one kind, by title and file.</summary>
    Public Class FavouritesSetList
        Public Property Items As New List(Of FavouritesSetListItem)
    End Class

    Public Class FavouritesSetListItem
        Public Property Title As String = ""
        Public Property Filename As String = ""
        Public Property ItemReference As Integer
        ''' <summary>A network set's items (it has no file).</summary>
        Public Property StaticItems As New List(Of FavouriteItemViewModel)
    End Class

    Public Class FavouritesPreferences
        ''' <summary>How a fired favourite plays.</summary>
        Public Enum PlayModeEnum
            Play
            PlayAndStop
            PlayOff
            AeRangePlay
            handleGroupSelect
        End Enum
    End Class
End Namespace
