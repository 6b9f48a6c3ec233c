Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>The favourites tile: the personal and shared sets of the program's favourites model.</summary>
    Public Class FavouritesSetView
        Inherits ViewTileBase

        ''' <summary>
        ''' A plain field with no change notification. The titles are read again only when a new
        ''' model is assigned, not when its sets change.
        ''' </summary>
        Private _ViewModel As FavouritesModel
        Public Property ViewModel As FavouritesModel
            Get
                Return _ViewModel
            End Get
            Set(value As FavouritesModel)
                _ViewModel = value
                RefreshDetails()
            End Set
        End Property

        Protected Overrides Function GetDetails() As IEnumerable(Of String)
            If ViewModel Is Nothing Then Return {}
            ' Personal set titles come first, then shared set titles, each in its collection's
            ' order. With no model, the list is empty.
            Return ViewModel.PersonalSets.Items.Concat(ViewModel.SharedSets.Items).Select(Function(s) s.Title)
        End Function
    End Class
End Namespace
